Imports System.Configuration
Imports System.Data.SqlClient

Namespace Global.MyDBTools

    ''' <summary>
    ''' 資料庫共用工具：連線字串、參數集合與關閉連線
    ''' </summary>
    Public Class DBBaseTool
        ''' <summary>
        ''' 設定檔 connectionStrings 中的連線名稱
        ''' </summary>
        Private Const ConnectionName As String = "AppCtrlCustom"

        ''' <summary>
        ''' 命令參數集合
        ''' </summary>
        Public Class ParameterCollection
            Inherits List(Of SqlParameter)
        End Class

        Protected Shared Function GetConnectionString() As String
            Return ConfigurationManager.ConnectionStrings(ConnectionName).ConnectionString
        End Function

        ''' <summary>
        ''' 關閉連線(沒有連線時不做事)
        ''' </summary>
        Public Shared Sub CloseCn(ByVal parCn As IDbConnection)
            If parCn IsNot Nothing Then parCn.Close()
        End Sub
    End Class

    ''' <summary>
    ''' SQL Server 工具
    ''' </summary>
    Public Class DBSQLTool
        Inherits DBBaseTool

        ''' <summary>
        ''' 檢查工作連線：沒有傳入連線時開新連線與交易並傳回 True，呼叫端負責認可或復原；
        ''' 已有連線時沿用其命令與交易，換上新的 SQL 與參數並傳回 False。
        ''' </summary>
        Public Shared Function CheckConnection(ByRef parSqlCm As SqlCommand, ByRef parSqlTrans As SqlTransaction, ByRef parSqlCn As SqlConnection, Optional ByVal parParams As ParameterCollection = Nothing, Optional ByVal parSql As String = Nothing) As Boolean
            Dim blnNew As Boolean = (parSqlCn Is Nothing)
            If blnNew Then
                parSqlCn = New SqlConnection(GetConnectionString())
                parSqlCn.Open()
                parSqlTrans = parSqlCn.BeginTransaction()
                parSqlCm = parSqlCn.CreateCommand()
                parSqlCm.Transaction = parSqlTrans
            End If
            parSqlCm.CommandText = parSql
            parSqlCm.Parameters.Clear()
            If parParams IsNot Nothing Then parSqlCm.Parameters.AddRange(parParams.ToArray())
            Return blnNew
        End Function

        ''' <summary>
        ''' 執行命令並傳回第一個值
        ''' </summary>
        Public Shared Function GetDBVal(ByVal parSqlCm As SqlCommand) As Object
            Return parSqlCm.ExecuteScalar()
        End Function

        ''' <summary>
        ''' 在新連線上建立命令
        ''' </summary>
        Public Shared Function CreateSqlCommand(ByVal parSql As String, ByVal parParams As ParameterCollection) As SqlCommand
            Dim cm As New SqlCommand(parSql, New SqlConnection(GetConnectionString()))
            If parParams IsNot Nothing Then cm.Parameters.AddRange(parParams.ToArray())
            Return cm
        End Function

        ''' <summary>
        ''' 執行命令並傳回資料表(連線由 Fill 開啟並關閉)
        ''' </summary>
        Public Shared Function GetDBTable(ByVal parSqlCm As SqlCommand) As DataTable
            Dim dt As New DataTable
            Using da As New SqlDataAdapter(parSqlCm)
                da.Fill(dt)
            End Using
            Return dt
        End Function
    End Class
End Namespace
