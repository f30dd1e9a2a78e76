Imports System.Web
Imports System.Web.UI

Namespace Global.ToolsFun

    ''' <summary>
    ''' 網頁訊息
    ''' </summary>
    Public Class WebMsgFun
        ''' <summary>
        ''' 以瀏覽器 alert 顯示訊息給目前要求的頁面使用者
        ''' </summary>
        Public Shared Sub Show(ByVal parMsg As String)
            Dim pg As Page = CType(HttpContext.Current.CurrentHandler, Page)
            pg.ClientScript.RegisterStartupScript(pg.GetType(), "WebMsgFun" & parMsg, "alert(" & HttpUtility.JavaScriptStringEncode(parMsg, True) & ");", True)
        End Sub
    End Class
End Namespace
