Imports System.Data.SqlClient
Imports AppCtrlCustom
Imports MyDBTools
Imports Xunit

''' <summary>
''' What the data class does, through MyDBTools and the SQL Server stand-in. Each test keeps to its own plan number.
''' </summary>
Public Class ActPayAttPaidFromTests
    Const Year As Integer = 113

    Private Shared Function Rows(acmNo As Integer, Optional acpPayNo As Integer = 0) As DataTable
        Return ActPayAttPaidFrom.GetSelectData(Year, acmNo, 0, 0, acpPayNo)
    End Function

    <Fact>
    Public Sub QueryFiltersByEachGivenKeyAndTakesCallersText()
        ActPayAttPaidFrom.InsertData(Year, 1001, 1, Year, 1, 0, "1", "甲廠商", "付款給甲廠商")
        ActPayAttPaidFrom.InsertData(Year, 1001, 1, Year, 2, 0, "2", "王小明", "付款給王小明")
        ActPayAttPaidFrom.InsertData(Year, 1001, 2, Year, 2, 0, "2", "李小華", "付款給李小華")
        ActPayAttPaidFrom.InsertData(Year, 1002, 1, Year, 1, 0, "3", "暫借零用金支付", "零用金")

        Assert.Equal(3, ActPayAttPaidFrom.GetSelectData(Year, 1001).Rows.Count)
        Dim one As DataTable = ActPayAttPaidFrom.GetSelectData(Year, 1001, 1, Year, 2)
        Assert.Equal(1, one.Rows.Count)
        Assert.Equal("王小明", one.Rows(0)("acpWho"))
        Assert.Equal("付款給王小明", one.Rows(0)("acpFullTxt"))

        Dim chosen As DataTable = ActPayAttPaidFrom.GetSelectData(Year, 1001, parSelectTxt:=" Select acpWho ", parWhereTxt:=" And acpOption = 2 ", parOrderTxt:=" acmNo1 Desc ")
        Assert.Equal(1, chosen.Columns.Count)
        Assert.Equal({"李小華", "王小明"}, chosen.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("acpWho"))))
    End Sub

    <Fact>
    Public Sub InsertAndDeleteOnTheirOwnConnection()
        Assert.Equal("Y", ActPayAttPaidFrom.InsertData(Year, 2001, 1, 0, 3, 0, "1", "甲廠商", "付款給甲廠商"))
        Dim saved As DataTable = Rows(2001, 3)
        Assert.Equal(1, saved.Rows.Count)
        Assert.Equal(Year, CInt(saved.Rows(0)("acpPayYear")))
        Assert.Equal(1, CInt(saved.Rows(0)("acpOption")))

        Assert.Equal("Y", ActPayAttPaidFrom.DeleteData(Year, 2001, 1, 0, 3, 0))
        Assert.Equal(0, Rows(2001, 3).Rows.Count)
    End Sub

    <Fact>
    Public Sub InsertAndDeleteShareTheCallersTransaction()
        ActPayAttPaidFrom.InsertData(Year, 3001, 1, Year, 1, 0, "1", "甲廠商", "付款給甲廠商")
        Dim cm As SqlCommand = Nothing, cn As SqlConnection = Nothing, tr As SqlTransaction = Nothing
        Assert.True(DBSQLTool.CheckConnection(cm, tr, cn))
        ActPayAttPaidFrom.DeleteData(Year, 3001, 1, Year, 1, 0, cm, cn, tr)
        ActPayAttPaidFrom.InsertData(Year, 3001, 1, Year, 1, 0, "2", "王小明", "付款給王小明", cm, cn, tr)
        Dim inTransaction As DataTable = ActPayAttPaidFrom.GetSelectData(Year, 3001, parSqlCm:=cm, parSqlCn:=cn, parTrans:=tr)
        Assert.Equal("王小明", inTransaction.Rows(0)("acpWho"))
        tr.Commit()
        cn.Close()

        Dim saved As DataTable = Rows(3001)
        Assert.Equal(1, saved.Rows.Count)
        Assert.Equal("王小明", saved.Rows(0)("acpWho"))
    End Sub

    <Fact>
    Public Sub CallersRollbackUndoesItsStatements()
        ActPayAttPaidFrom.InsertData(Year, 3002, 1, Year, 1, 0, "1", "甲廠商", "付款給甲廠商")
        Dim cm As SqlCommand = Nothing, cn As SqlConnection = Nothing, tr As SqlTransaction = Nothing
        DBSQLTool.CheckConnection(cm, tr, cn)
        ActPayAttPaidFrom.DeleteData(Year, 3002, 1, Year, 1, 0, cm, cn, tr)
        ActPayAttPaidFrom.InsertData(Year, 3002, 1, Year, 2, 0, "2", "王小明", "付款給王小明", cm, cn, tr)
        tr.Rollback()
        cn.Close()

        Dim kept As DataTable = Rows(3002)
        Assert.Equal(1, kept.Rows.Count)
        Assert.Equal("甲廠商", kept.Rows(0)("acpWho"))
    End Sub

    <Fact>
    Public Sub SecondInsertOfTheSameKeyThrows()
        ActPayAttPaidFrom.InsertData(Year, 5001, 1, Year, 1, 0, "1", "甲廠商", "付款給甲廠商")
        Assert.Throws(Of SqlException)(Sub() ActPayAttPaidFrom.InsertData(Year, 5001, 1, Year, 1, 0, "2", "王小明", "付款給王小明"))
        Assert.Equal("甲廠商", Rows(5001).Rows(0)("acpWho"))
    End Sub

    <Fact>
    Public Sub UpdateChangesTheRowAndMovesItToNewKeys()
        ActPayAttPaidFrom.InsertData(Year, 4001, 1, Year, 1, 1, "1", "甲廠商", "付款給甲廠商")
        Assert.Equal("Y", ActPayAttPaidFrom.UpdateData(Year, 4001, 1, Year, 1, 1, "2", "陳喆"))
        Dim changed As DataTable = Rows(4001, 1)
        Assert.Equal(2, CInt(changed.Rows(0)("acpOption")))
        Assert.Equal("陳喆", changed.Rows(0)("acpWho"))

        ActPayAttPaidFrom.UpdateData(Year, 4001, 1, Year, 7, 1, "3", "暫借零用金支付", Year, 4001, 1, Year, 1, 1)
        Assert.Equal(0, Rows(4001, 1).Rows.Count)
        Dim moved As DataTable = Rows(4001, 7)
        Assert.Equal(3, CInt(moved.Rows(0)("acpOption")))
        Assert.Equal("暫借零用金支付", moved.Rows(0)("acpWho"))

        ActPayAttPaidFrom.InsertData(Year, 4002, 0, Year, 1, 0, "1", "甲廠商", "付款給甲廠商")
        ActPayAttPaidFrom.UpdateData(Year, 4002, 0, Year, 1, 0, "2", "王小明")
        Assert.Equal("王小明", Rows(4002).Rows(0)("acpWho"))
    End Sub
End Class
