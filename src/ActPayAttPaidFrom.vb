Imports System.Data.SqlClient
Imports MyDBTools.DBSQLTool
Imports MyDBTools.DBBaseTool
''' <summary>
''' Each data method pairs one of the SQL builders below with a ParameterCollection whose names must
''' match that builder's placeholders; all but GetSelectData report success by returning "Y" and
''' raise errors to the caller.
''' </summary>
Public Class ActPayAttPaidFrom
    ''' <summary>
    ''' 取得刪除Table資料內容
    ''' </summary>
    ''' 
    Public Shared Function GetDeleteSql() As String
        Dim strSQL As String
        ' Rows are matched on all six key columns together, so only a row with the exact
        ' combination of acmYear, acmNo, acmNo1, acpPayYear, acpPayNo and acpPayNo1 is removed;
        ' DeleteData supplies all six parameters.
        strSQL = " Delete From  ActPayAttPaidFrom
               Where 1=1 
                   And acmYear = @paracmYear
                   And acmNo = @paracmNo
                   And acmNo1 = @paracmNo1
                   And acpPayYear = @paracpPayYear
                   And acpPayNo = @paracpPayNo
                   And acpPayNo1 = @paracpPayNo1
"
        Return strSQL
    End Function

    ''' <summary>
    ''' 取得修改Table資料內容
    ''' </summary>
    ''' 
    Public Shared Function GetEditSql() As String
        Dim strSQL As String
        ' The Set list rewrites all six key columns from the new values while the Where clause
        ' locates the row by the @parOld values, so a key can be changed in one statement;
        ' acpFullTxt is not in the Set list and stays as it was.
        strSQL = " Update ActPayAttPaidFrom Set 
               acmYear = @paracmYear, acmNo = @paracmNo 
, acmNo1 = @paracmNo1, acpPayYear = @paracpPayYear 
, acpPayNo = @paracpPayNo, acpPayNo1 = @paracpPayNo1 
, acpOption = @paracpOption, acpWho = @paracpWho 
                    Where 1=1 
                And acmYear = @parOldacmYear And acmNo = @parOldacmNo
                And acmNo1 = @parOldacmNo1 And acpPayYear = @parOldacpPayYear
                And acpPayNo = @parOldacpPayNo And acpPayNo1 = @parOldacpPayNo1
"
        Return strSQL
    End Function

    ''' <summary>
    ''' 取得新增Table資料內容
    ''' </summary>
    ''' 
    Public Shared Function GetInsertSql() As String
        Dim strSQL As String
        ' The nine columns and nine placeholders line up by position; InsertData adds one
        ' parameter for each placeholder, including @parAcpFullTxt.
        strSQL = " Insert Into ActPayAttPaidFrom ( 
acmYear , acmNo , acmNo1
 , acpPayYear , acpPayNo , acpPayNo1
 , acpOption , acpWho, acpFullTxt                       
                                  ) Values (
@paracmYear , @paracmNo , @paracmNo1
 , @paracpPayYear , @paracpPayNo , @paracpPayNo1
 , @paracpOption , @paracpWho, @parAcpFullTxt                      
                            )"
        Return strSQL
    End Function

    ''' <summary>
    ''' 取得搜尋Table資料內容
    ''' </summary>
    ''' 
    Public Shared Function GetSelectSql(Optional ByVal paracmYear As Integer = Nothing, Optional ByVal paracmNo As Integer = Nothing, Optional ByVal paracmNo1 As Integer = Nothing, Optional ByVal paracpPayYear As Integer = Nothing, Optional ByVal paracpPayNo As Integer = Nothing, Optional ByVal paracpPayNo1 As Integer = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        Dim strSQL As String
        ' A caller-supplied select clause replaces the whole ' Select * ' text, so it must itself
        ' start with Select and name the columns to return.
        If parSelectTxt <> Nothing Then
            strSQL = parSelectTxt
        Else
            strSQL = " Select * "
        End If
        ' 'Where 1=1' is always true, so every optional condition below can be appended with a
        ' leading And, whichever of them are present.
        strSQL += "  From  ActPayAttPaidFrom
                                Where 1=1 
"
        ' An omitted Optional Integer arrives as 0, so each key filter is added only for values
        ' above 0; for example paracmYear=5 with every other argument omitted gives '... Where 1=1
        ' And acmYear = @paracmYear Order By 1'.
        If paracmYear > 0 Then
            strSQL += " And acmYear =  @paracmYear"
        End If
        If paracmNo > 0 Then
            strSQL += " And acmNo =  @paracmNo"
        End If
        If paracmNo1 > 0 Then
            strSQL += " And acmNo1 =  @paracmNo1"
        End If
        If paracpPayYear > 0 Then
            strSQL += " And acpPayYear =  @paracpPayYear"
        End If
        If paracpPayNo > 0 Then
            strSQL += " And acpPayNo =  @paracpPayNo"
        End If
        If paracpPayNo1 > 0 Then
            strSQL += " And acpPayNo1 =  @paracpPayNo1"
        End If
        ' parWhereTxt is appended as-is right after the last condition, so it has to bring its own
        ' leading space and connector, such as ' And acpWho = ...'.
        If parWhereTxt <> Nothing Then
            strSQL += parWhereTxt
        End If
        ' Order By is always emitted, so a sort has to be given; without parOrderTxt the rows are
        ' sorted by ordinal 1, the first column of the select list.
        strSQL += "  Order By  "
        If parOrderTxt <> Nothing Then
            strSQL += parOrderTxt
        Else
            strSQL += "  1  "
        End If
        Return strSQL
    End Function

    ''' <summary>
    ''' 修改資料
    ''' </summary>
    Public Shared Function UpdateData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPayNo1 As Integer, Optional ByVal parAcpOption As String = Nothing, Optional ByVal parAcpWho As String = Nothing, Optional ByVal parOldAcmYear As Integer = Nothing, Optional ByVal parOldAcmNo As Integer = Nothing, Optional ByVal parOldAcmNo1 As Integer = Nothing, Optional ByVal parOldAcpPayYear As Integer = Nothing, Optional ByVal parOldAcpPayNo As Integer = Nothing, Optional ByVal parOldAcpPayNo1 As Integer = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        Dim blnNewConnection As Boolean
        Dim paramCol As New ParameterCollection
        Dim parameter As SqlParameter
        '條件
        parameter = New SqlParameter("@parOldAcmYear", SqlDbType.SmallInt)
        ' Each old-key value falls back to the new value when it is 0 or less, so calling without
        ' old keys updates the row in place; for example parAcmYear=7 with parOldAcmYear=0 matches
        ' acmYear=7, while parOldAcmYear=6 moves the row from 6 to 7. If both are 0 or less the
        ' SQL NULL makes the Where clause match no row.
        parameter.Value = IIf(parOldAcmYear > 0, parOldAcmYear, IIf(parAcmYear > 0, parAcmYear, SqlTypes.SqlInt16.Null))
        paramCol.Add(parameter)
        parameter = New SqlParameter("@parAcmYear", SqlDbType.SmallInt)
        parameter.Value = IIf(parAcmYear > 0, parAcmYear, SqlTypes.SqlInt16.Null)
        paramCol.Add(parameter)
        parameter = New SqlParameter("@parOldAcmNo", SqlDbType.Int)
        parameter.Value = IIf(parOldAcmNo > 0, parOldAcmNo, IIf(parAcmNo > 0, parAcmNo, SqlTypes.SqlInt32.Null))
        paramCol.Add(parameter)
        parameter = New SqlParameter("@parAcmNo", SqlDbType.Int)
        parameter.Value = IIf(parAcmNo > 0, parAcmNo, SqlTypes.SqlInt32.Null)
        paramCol.Add(parameter)
        parameter = New SqlParameter("@parOldAcmNo1", SqlDbType.SmallInt)
        ' Unlike the year and number keys, acmNo1 and acpPayNo1 have no NULL fallback: a value of
        ' 0 or less is passed through unchanged, both as the new value and as the old-key match.
        parameter.Value = IIf(parOldAcmNo1 > 0, parOldAcmNo1, parAcmNo1)
        paramCol.Add(parameter)
        parameter = New SqlParameter("@parAcmNo1", SqlDbType.SmallInt)
        parameter.Value = parAcmNo1
        paramCol.Add(parameter)
        parameter = New SqlParameter("@parOldAcpPayYear", SqlDbType.SmallInt)
        parameter.Value = IIf(parOldAcpPayYear > 0, parOldAcpPayYear, IIf(parAcpPayYear > 0, parAcpPayYear, SqlTypes.SqlInt16.Null))
        paramCol.Add(parameter)
        parameter = New SqlParameter("@parAcpPayYear", SqlDbType.SmallInt)
        parameter.Value = IIf(parAcpPayYear > 0, parAcpPayYear, SqlTypes.SqlInt16.Null)
        paramCol.Add(parameter)
        parameter = New SqlParameter("@parOldAcpPayNo", SqlDbType.SmallInt)
        parameter.Value = IIf(parOldAcpPayNo > 0, parOldAcpPayNo, IIf(parAcpPayNo > 0, parAcpPayNo, SqlTypes.SqlInt16.Null))
        paramCol.Add(parameter)
        parameter = New SqlParameter("@parAcpPayNo", SqlDbType.SmallInt)
        parameter.Value = IIf(parAcpPayNo > 0, parAcpPayNo, SqlTypes.SqlInt16.Null)
        paramCol.Add(parameter)
        parameter = New SqlParameter("@parOldAcpPayNo1", SqlDbType.SmallInt)
        parameter.Value = IIf(parOldAcpPayNo1 > 0, parOldAcpPayNo1, parAcpPayNo1)
        paramCol.Add(parameter)
        parameter = New SqlParameter("@parAcpPayNo1", SqlDbType.SmallInt)
        parameter.Value = parAcpPayNo1
        paramCol.Add(parameter)
        '修改資料
        parameter = New SqlParameter("@parAcpOption", SqlDbType.TinyInt)
        ' parAcpOption is text bound to a TinyInt column, so its content must convert to a small
        ' whole number when the command runs; when it is Nothing the column is written as NULL.
        parameter.Value = IIf(parAcpOption <> Nothing, parAcpOption, DBNull.Value)
        paramCol.Add(parameter)
        parameter = New SqlParameter("@parAcpWho", SqlDbType.NVarChar)
        parameter.Value = IIf(parAcpWho <> Nothing, parAcpWho, DBNull.Value)
        paramCol.Add(parameter)
        ''檢查工作連線相關資訊(並取得 SqlCommand 資料) 
        blnNewConnection = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, paramCol, GetEditSql()) '過程中會new一個connection
        Try
            '執行
            GetDBVal(parSqlCm)
            ' The commit comes before Return so the change is durable before "Y" is reported; the
            ' Finally block still runs afterwards and releases the connection.
            If blnNewConnection Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            ' On failure the locally owned transaction is rolled back before the exception is
            ' raised again, so a new connection never leaves a half-finished update behind.
            If blnNewConnection Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            ' The command is disposed before the connection is closed, and only on the locally
            ' owned path, so a connection passed in by the caller stays open for later calls in
            ' the same transaction.
            If blnNewConnection Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' 新增資料
    ''' </summary>
    Public Shared Function InsertData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPayNo1 As Integer, Optional ByVal parAcpOption As String = Nothing, Optional ByVal parAcpWho As String = Nothing, Optional ByVal parAcpFullTxt As String = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        Dim blnNewConnection As Boolean
        Dim paramCol As New ParameterCollection
        Dim parameter As SqlParameter
        '新增資料
        parameter = New SqlParameter("@parAcmYear", SqlDbType.SmallInt)
        parameter.Value = parAcmYear
        paramCol.Add(parameter)
        parameter = New SqlParameter("@parAcmNo", SqlDbType.Int)
        parameter.Value = parAcmNo
        paramCol.Add(parameter)
        parameter = New SqlParameter("@parAcmNo1", SqlDbType.SmallInt)
        parameter.Value = parAcmNo1
        paramCol.Add(parameter)
        parameter = New SqlParameter("@parAcpPayYear", SqlDbType.SmallInt)
        ' A pay year of 0 or less defaults to the record's own acmYear; for example parAcmYear=5
        ' with parAcpPayYear=0 stores acpPayYear=5. The other key values are stored exactly as
        ' given, 0 included.
        parameter.Value = IIf(parAcpPayYear > 0, parAcpPayYear, parAcmYear)
        paramCol.Add(parameter)
        parameter = New SqlParameter("@parAcpPayNo", SqlDbType.SmallInt)
        parameter.Value = parAcpPayNo
        paramCol.Add(parameter)
        parameter = New SqlParameter("@parAcpPayNo1", SqlDbType.SmallInt)
        parameter.Value = parAcpPayNo1
        paramCol.Add(parameter)
        parameter = New SqlParameter("@parAcpOption", SqlDbType.TinyInt)
        ' The optional text fields become NULL when they are Nothing, so an insert without
        ' acpOption, acpWho or acpFullTxt still supplies every placeholder of GetInsertSql.
        parameter.Value = IIf(parAcpOption <> Nothing, parAcpOption, DBNull.Value)
        paramCol.Add(parameter)
        parameter = New SqlParameter("@parAcpWho", SqlDbType.NVarChar)
        parameter.Value = IIf(parAcpWho <> Nothing, parAcpWho, DBNull.Value)
        paramCol.Add(parameter)
        parameter = New SqlParameter("@parAcpFullTxt", SqlDbType.NVarChar)
        parameter.Value = IIf(parAcpFullTxt <> Nothing, parAcpFullTxt, DBNull.Value)
        paramCol.Add(parameter)
        ''檢查工作連線相關資訊(並取得 SqlCommand 資料) 
        blnNewConnection = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, paramCol, GetInsertSql()) '過程中會new一個connection
        Try
            '執行
            GetDBVal(parSqlCm)
            If blnNewConnection Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            If blnNewConnection Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If blnNewConnection Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' 刪除資料
    ''' </summary>
    Public Shared Function DeleteData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPayNo1 As Integer, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        Dim blnNewConnection As Boolean
        Dim paramCol As New ParameterCollection
        Dim parameter As SqlParameter

        parameter = New SqlParameter("@parAcmYear", SqlDbType.SmallInt)
        parameter.Value = parAcmYear
        paramCol.Add(parameter)
        parameter = New SqlParameter("@parAcmNo", SqlDbType.Int)
        parameter.Value = parAcmNo
        paramCol.Add(parameter)
        parameter = New SqlParameter("@parAcmNo1", SqlDbType.SmallInt)
        parameter.Value = parAcmNo1
        paramCol.Add(parameter)
        parameter = New SqlParameter("@parAcpPayYear", SqlDbType.SmallInt)
        ' The same pay-year default as InsertData applies, so a delete called with parAcpPayYear=0
        ' targets the row whose acpPayYear equals acmYear, the row an insert with the same
        ' arguments would have created.
        parameter.Value = IIf(parAcpPayYear > 0, parAcpPayYear, parAcmYear)
        paramCol.Add(parameter)
        parameter = New SqlParameter("@parAcpPayNo", SqlDbType.SmallInt)
        parameter.Value = parAcpPayNo
        paramCol.Add(parameter)
        parameter = New SqlParameter("@parAcpPayNo1", SqlDbType.SmallInt)
        parameter.Value = parAcpPayNo1
        paramCol.Add(parameter)
        ''檢查工作連線相關資訊(並取得 SqlCommand 資料) 
        blnNewConnection = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, paramCol, GetDeleteSql()) '過程中會new一個connection
        Try
            '執行
            GetDBVal(parSqlCm)
            If blnNewConnection Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            If blnNewConnection Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If blnNewConnection Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function


    ''' <summary>
    ''' 取得搜尋Table資料內容
    ''' </summary>
    Public Shared Function GetSelectData(Optional ByVal parAcmYear As Integer = Nothing, Optional ByVal parAcmNo As Integer = Nothing, Optional ByVal parAcmNo1 As Integer = Nothing, Optional ByVal parAcpPayYear As Integer = Nothing, Optional ByVal parAcpPayNo As Integer = Nothing, Optional ByVal parAcpPayNo1 As Integer = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing) As DataTable
        Dim sqlCm As SqlCommand = parSqlCm
        ' Ownership is decided here by whether a connection was passed in, not by the flag
        ' CheckConnection returns as in the write methods.
        Dim blnNewConnection As Boolean = (parSqlCn Is Nothing)
        Dim paramCol As New ParameterCollection
        Dim parameter As SqlParameter
        Try
            '主key
            If parAcmYear > 0 Then
                parameter = New SqlParameter("@parAcmYear", SqlDbType.SmallInt)
                parameter.Value = parAcmYear
                paramCol.Add(parameter)
            End If
            If parAcmNo > 0 Then
                parameter = New SqlParameter("@parAcmNo", SqlDbType.Int)
                parameter.Value = parAcmNo
                paramCol.Add(parameter)
            End If
            If parAcmNo1 > 0 Then
                parameter = New SqlParameter("@parAcmNo1", SqlDbType.SmallInt)
                parameter.Value = parAcmNo1
                paramCol.Add(parameter)
            End If
            If parAcpPayYear > 0 Then
                parameter = New SqlParameter("@parAcpPayYear", SqlDbType.SmallInt)
                parameter.Value = parAcpPayYear
                paramCol.Add(parameter)
            End If
            If parAcpPayNo > 0 Then
                parameter = New SqlParameter("@parAcpPayNo", SqlDbType.SmallInt)
                parameter.Value = parAcpPayNo
                paramCol.Add(parameter)
            End If
            If parAcpPayNo1 > 0 Then
                parameter = New SqlParameter("@parAcpPayNo1", SqlDbType.SmallInt)
                parameter.Value = parAcpPayNo1
                paramCol.Add(parameter)
            End If
            ''其他搜尋條件(沒有傳入連線時在新連線上查詢，有則沿用呼叫端的命令與交易)
            Dim strSQL As String = GetSelectSql(parAcmYear, parAcmNo, parAcmNo1, parAcpPayYear, parAcpPayNo, parAcpPayNo1, parSelectTxt, parWhereTxt, parOrderTxt)
            ' Without a caller connection a standalone command is built from the SQL and
            ' parameters. With one, the caller's command and transaction are reused, so the query
            ' can see uncommitted changes made earlier in that transaction.
            If blnNewConnection Then
                sqlCm = CreateSqlCommand(strSQL, paramCol)
            Else
                ' The returned ownership flag is ignored here because ownership was already fixed
                ' from parSqlCn, so nothing on this path is closed by this method.
                CheckConnection(sqlCm, parTrans, parSqlCn, paramCol, strSQL)
            End If
            Return GetDBTable(sqlCm)
        Catch ex As Exception
            Throw ex
        Finally
            '只關閉自己開的連線，呼叫端的連線留給呼叫端
            If blnNewConnection AndAlso sqlCm IsNot Nothing Then CloseCn(sqlCm.Connection)
        End Try
    End Function

End Class
