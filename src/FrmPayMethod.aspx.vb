''' <summary>
''' Reads plan and voucher keys from the query string on every request, decides from the data stage
''' whether editing is allowed, and on the first load fills the payee choice from the stored row.
''' Saving deletes the existing record for the six keys and then inserts the chosen option, name and
''' memo in one transaction, rolling back and showing the error if either step throws. Deleting
''' removes the record for the same keys. The keys are held in instance fields that Page_Load sets,
''' so Page_Load must run before either button handler reads them.
''' </summary>
Public Class FrmPayMethod
    Inherits System.Web.UI.Page

    '傳遞參數
    Dim intDefYear As Integer = 0                        '年度
    Dim intDefAcmNo As Integer = 0                       '計畫編號 
    Dim intDefAcmNo1 As Integer = 0                      '起別

    ''' <summary>
    ''' Voucher year falls back to the plan year in Page_Load when the query string gives none or
    ''' zero.
    ''' </summary>
    Dim intDefAcpPayYear As Integer = 0                  '傳票年 
    Dim intDefAcpPayNo As Integer = 0                    '傳票號碼
    Dim intDefAcpPayNo1 As Integer = 0                   '傳票 起
    ''' <summary>
    ''' Compared case-insensitively with P and P1; any other value, including a missing parameter,
    ''' reaches the branch that enables both buttons.
    ''' </summary>
    Dim strStage As String                               '資料階段

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        '----參數----
        intDefYear = Val(Request.QueryString("acmYear") & "")               '年度    
        intDefAcmNo = Val(Request.QueryString("acmNo") & "")                '計畫編號
        intDefAcmNo1 = Val(Request.QueryString("acmNo1") & "")              '計畫 起
        intDefAcpPayYear = Val(Request.QueryString("acpPayYear") & "")      '傳票年度
        intDefAcpPayNo = Val(Request.QueryString("acpPayNo") & "")          '傳票號碼
        intDefAcpPayNo1 = Val(Request.QueryString("acpPayNo1") & "")        '傳票 起
        strStage = Request.QueryString("datastage")                         '資料階段 P:暫付　P1:暫付轉正

        If intDefAcpPayYear = 0 Then intDefAcpPayYear = intDefYear

        '----檢查----
        If (intDefYear = 0) OrElse (intDefAcmNo = 0) Then
            LBMsg.Text = "參數有誤，請確認主畫面有點選資料。"
            BtnDel.Enabled = False
            BtnSave.Enabled = False
        Else
            ' For stages P and P1 a nonzero voucher number leaves the buttons and message
            ' untouched, so they keep whatever state they already had.
            If (LCase(strStage) = LCase("P")) Then
                '查詢暫付款資料在新增
                If (intDefAcpPayNo = 0) Then
                    LBMsg.Text = "請先報支核銷後，在編輯此單元資料。"
                    BtnDel.Enabled = False
                    BtnSave.Enabled = False
                End If
            ElseIf (LCase(strStage) = LCase("P1")) Then
                '查詢暫付款資料在新增
                If (intDefAcpPayNo1 = 0) Then
                    LBMsg.Text = "請先作暫付轉正核銷後，在編輯此單元資料。"
                    BtnDel.Enabled = False
                    BtnSave.Enabled = False
                End If
            Else
                LBMsg.Text = ""
                BtnDel.Enabled = True
                BtnSave.Enabled = True
            End If
        End If

        '----抓資料----
        If (Not IsPostBack) Then
            ' Loading only on the first request keeps a postback from overwriting the user's
            ' selection before the click handlers read it.
            Call GetSelectData()
        End If
    End Sub

    Private Sub GetSelectData()
        ' Without a voucher number there is no row to look up, so the controls stay empty.
        If intDefAcpPayNo <= 0 Then
            Exit Sub
        End If
        '抓資料
        Dim dt As DataTable

        dt = ActPayAttPaidFrom.GetSelectData(intDefYear, intDefAcmNo, intDefAcmNo1, _
                                             intDefAcpPayYear, intDefAcpPayNo, intDefAcpPayNo1)

        Call ShowData(dt)
    End Sub

    Private Sub ShowData(ByVal parDT As DataTable)
        ' Only the first row is used; an empty or missing table leaves the controls unchanged.
        If (parDT Is Nothing) OrElse (parDT.Rows.Count <= 0) Then Exit Sub

        Dim drRow As DataRow
        Dim strWho As String
        Dim inOption

        drRow = parDT.Rows(0)

        strWho = drRow("acpWho").ToString
        inOption = drRow("acpOption")

        ' Option 3 fills no text box because its name is fixed at save time; any other value
        ' selects no radio button.
        If (inOption = 1) Then
            txtFactory.Text = strWho
            rdo1.Checked = True
        ElseIf (inOption = 2) Then
            txtPerson.Text = strWho
            rdo2.Checked = True
        ElseIf (inOption = 3) Then
            rdo3.Checked = True
        End If

    End Sub

    Protected Sub BtnSave_Click(sender As Object, e As EventArgs) Handles BtnSave.Click
        '傳票檢查參數
        If (intDefYear <= 0) OrElse (intDefAcmNo <= 0) OrElse (intDefAcpPayYear <= 0) OrElse (intDefAcpPayNo <= 0) Then
            ToolsFun.WebMsgFun.Show("參數有誤，無法新增資料。")
            Exit Sub
        End If

        If (rdo1.Checked = False) AndAlso (rdo2.Checked = False) AndAlso (rdo3.Checked = False) Then
            ToolsFun.WebMsgFun.Show("請選擇一個付款對象。")
            Exit Sub
        End If

        Dim intOption As Integer      '付款對象選項
        Dim strName As String         '對象名稱
        Dim strMemo As String         '摘要

        '要記錄的值
        If (rdo1.Checked) Then
            intOption = 1
            strName = txtFactory.Text
            ' The memo replaces the placeholder in the label text with the name, so a label "Paid
            ' to {@Option1}" and the name "ABC" give "Paid to ABC".
            strMemo = Label1.Text.Replace("{@Option1}", strName)

        ElseIf (rdo2.Checked) Then
            intOption = 2
            strName = txtPerson.Text
            strMemo = Label2.Text.Replace("{@Option2}", strName)

        ElseIf (rdo3.Checked) Then
            intOption = 3
            strName = "暫借零用金支付"
            strMemo = Label3.Text.Replace("{@Option3}", strName)
        End If

        Dim dbCmd As SqlClient.SqlCommand
        Dim dbConn As SqlClient.SqlConnection
        Dim dbTran As SqlClient.SqlTransaction

        ' The command, transaction and connection declared above are used only after this call, so
        ' it must supply all three for the delete and insert below.
        MyDBTools.DBSQLTool.CheckConnection(dbCmd, dbTran, dbConn)

        ' Delete and insert share one transaction, so the old record is replaced only if both
        ' succeed.
        Try
            '刪除之前的資料
            ActPayAttPaidFrom.DeleteData(intDefYear, intDefAcmNo, intDefAcmNo1, _
                                         intDefAcpPayYear, intDefAcpPayNo, intDefAcpPayNo1, _
                                         dbCmd, dbConn, dbTran)

            '新增
            ActPayAttPaidFrom.InsertData(intDefYear, intDefAcmNo, intDefAcmNo1, _
                                         intDefAcpPayYear, intDefAcpPayNo, intDefAcpPayNo1, _
                                         intOption, strName, strMemo, dbCmd, dbConn, dbTran)
            '認可
            dbTran.Commit()

            ToolsFun.WebMsgFun.Show("存檔成功。")

        Catch ex As Exception
            ' Undoes the delete as well when the insert fails, then shows the exception text to
            ' the user.
            dbTran.Rollback()
            ToolsFun.WebMsgFun.Show(ex.Message)
        Finally
            ' Runs on both success and failure, so the connection is closed even after a rollback.
            dbConn.Close()
            dbConn.Dispose()
            dbCmd.Dispose()
            dbTran.Dispose()
        End Try
    End Sub

    Protected Sub BtnDel_Click(sender As Object, e As EventArgs) Handles BtnDel.Click
        '傳票檢查參數
        If (intDefYear <= 0) OrElse (intDefAcmNo <= 0) OrElse (intDefAcpPayYear <= 0) OrElse (intDefAcpPayNo <= 0) Then
            ToolsFun.WebMsgFun.Show("參數有誤，無法刪除資料。")
            Exit Sub
        End If

        ' This delete passes no command, connection or transaction, unlike the delete in the save
        ' path.
        ActPayAttPaidFrom.DeleteData(intDefYear, intDefAcmNo, intDefAcmNo1, _
                                     intDefAcpPayYear, intDefAcpPayNo, intDefAcpPayNo1)

        ToolsFun.WebMsgFun.Show("資料刪除成功。")
    End Sub
End Class
