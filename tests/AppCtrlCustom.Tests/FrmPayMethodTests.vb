Imports System.Collections.Specialized
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports AppCtrlCustom
Imports Xunit

''' <summary>
''' What the page does over HTTP, against the site that run.sh starts, posting back as a browser does.
''' </summary>
Public Class FrmPayMethodTests
    Const Year As Integer = 113

    ''' <summary>The page as a browser holds it: fetched, then posted back with its hidden fields.</summary>
    Private Class WebPage
        Private ReadOnly url As String
        Public Html As String

        Sub New(query As String)
            url = "http://127.0.0.1:8080/FrmPayMethod.aspx?" & query
            Using client As New WebClient With {.Encoding = Encoding.UTF8}
                Html = client.DownloadString(url)
            End Using
        End Sub

        Sub PostBack(button As String, Optional payee As String = Nothing, Optional box As String = Nothing, Optional name As String = Nothing)
            Dim form As New NameValueCollection
            For Each m As Match In Regex.Matches(Html, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]*"" value=""([^""]*)""")
                form(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
            Next
            form(button) = button
            If payee IsNot Nothing Then form("PaidFrom") = payee
            If box IsNot Nothing Then form(box) = name
            Using client As New WebClient
                Html = Encoding.UTF8.GetString(client.UploadValues(url, form))
            End Using
        End Sub

        Function Alert() As String
            Return Regex.Match(Html, "alert\(""(.*?)""\);").Groups(1).Value
        End Function

        Function Message() As String
            Return Regex.Match(Html, "<span id=""LBMsg"">(.*?)</span>").Groups(1).Value
        End Function

        Function IsDisabled(id As String) As Boolean
            Return Regex.Match(Html, "<input[^>]*id=""" & id & """[^>]*>").Value.Contains("disabled")
        End Function
    End Class

    Private Shared Function SavedRow(acmNo As Integer) As DataRow
        Dim dt As DataTable = ActPayAttPaidFrom.GetSelectData(Year, acmNo, 1, Year, 4)
        Assert.Equal(1, dt.Rows.Count)
        Return dt.Rows(0)
    End Function

    <Theory>
    <InlineData("acmNo=6001", "參數有誤，請確認主畫面有點選資料。")>
    <InlineData("acmYear=113&acmNo=6001&datastage=p", "請先報支核銷後，在編輯此單元資料。")>
    <InlineData("acmYear=113&acmNo=6001&acpPayNo=4&datastage=P1", "請先作暫付轉正核銷後，在編輯此單元資料。")>
    Public Sub OpeningWithoutTheVoucherDisablesBothButtons(query As String, message As String)
        Dim page As New WebPage(query)
        Assert.Equal(message, page.Message())
        Assert.True(page.IsDisabled("BtnSave"))
        Assert.True(page.IsDisabled("BtnDel"))
    End Sub

    <Fact>
    Public Sub OpeningShowsTheSavedPayeeUnderThePlanYear()
        ActPayAttPaidFrom.InsertData(Year, 6002, 1, Year, 4, 0, "2", "王小明", "本案款項逕付王小明。")
        Dim page As New WebPage("acmYear=113&acmNo=6002&acmNo1=1&acpPayNo=4&datastage=P")
        Assert.Matches("id=""rdo2""[^>]*checked", page.Html)
        Assert.Matches("value=""王小明"" name=""txtPerson""", page.Html)
        Assert.False(page.IsDisabled("BtnSave"))
    End Sub

    <Fact>
    Public Sub SavingReplacesTheVouchersPayee()
        Dim page As New WebPage("acmYear=113&acmNo=6003&acmNo1=1&acpPayYear=113&acpPayNo=4")
        page.PostBack("BtnSave", "rdo1", "txtFactory", "大同公司")
        Assert.Equal("存檔成功。", page.Alert())
        Assert.Equal("本案款項逕付廠商大同公司。", SavedRow(6003)("acpFullTxt"))

        page.PostBack("BtnSave", "rdo2", "txtPerson", "王小明")
        Dim row As DataRow = SavedRow(6003)
        Assert.Equal(2, CInt(row("acpOption")))
        Assert.Equal("本案款項逕付王小明。", row("acpFullTxt"))

        page.PostBack("BtnSave", "rdo3")
        row = SavedRow(6003)
        Assert.Equal(3, CInt(row("acpOption")))
        Assert.Equal("暫借零用金支付", row("acpWho"))
        Assert.Equal("本案款項由暫借零用金支付。", row("acpFullTxt"))
    End Sub

    <Fact>
    Public Sub SavingWithNoPayeeChosenIsRefused()
        Dim page As New WebPage("acmYear=113&acmNo=6004&acmNo1=1&acpPayNo=4")
        page.PostBack("BtnSave")
        Assert.Equal("請選擇一個付款對象。", page.Alert())
        Assert.Equal(0, ActPayAttPaidFrom.GetSelectData(Year, 6004).Rows.Count)
    End Sub

    <Theory>
    <InlineData("BtnSave", "參數有誤，無法新增資料。")>
    <InlineData("BtnDel", "參數有誤，無法刪除資料。")>
    Public Sub ButtonsRefuseAPageWithNoVoucherNumber(button As String, message As String)
        Dim page As New WebPage("acmYear=113&acmNo=6005&acmNo1=1")
        page.PostBack(button, "rdo1", "txtFactory", "大同公司")
        Assert.Equal(message, page.Alert())
        Assert.Equal(0, ActPayAttPaidFrom.GetSelectData(Year, 6005).Rows.Count)
    End Sub

    <Fact>
    Public Sub DeletingRemovesTheVouchersPayee()
        ActPayAttPaidFrom.InsertData(Year, 6006, 1, Year, 4, 0, "1", "大同公司", "本案款項逕付廠商大同公司。")
        Dim page As New WebPage("acmYear=113&acmNo=6006&acmNo1=1&acpPayYear=113&acpPayNo=4")
        page.PostBack("BtnDel")
        Assert.Equal("資料刪除成功。", page.Alert())
        Assert.Equal(0, ActPayAttPaidFrom.GetSelectData(Year, 6006).Rows.Count)
    End Sub
End Class
