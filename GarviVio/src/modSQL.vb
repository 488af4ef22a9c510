Imports System.Data.SqlClient

''' <summary>
''' The SQL Server twins of the modSQLite calls. Each opens its own connection from the connection
''' string it is given and closes it before returning.
''' </summary>
Public Module modSQL
    ''' <summary>
    ''' Returns the first result table, or Nothing after a failure, which goes to a message box or,
    ''' with blnMsgBoxAlert False, to the log file; FuncEx is only assigned on failure.
    ''' </summary>
    Public Function GetSQLDataTable(ByVal strQuery As String, ByVal strConnectionString As String, Optional ByVal blnMsgBoxAlert As Boolean = True, Optional ByRef FuncEx As Exception = Nothing) As DataTable
        Try
            Using objConnection As New SqlConnection(strConnectionString), objAdapter As New SqlDataAdapter(strQuery, objConnection)
                Dim dsData As New DataSet
                objAdapter.Fill(dsData)
                Return dsData.Tables(0)
            End Using
        Catch ex As Exception
            ReportSQLError("GetSQLDataTable", ex, blnMsgBoxAlert)
            FuncEx = ex
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the number of rows the statement inserted, or 0 after a failure.
    ''' </summary>
    Public Function InsertSQLRecordQuery(ByVal strQuery As String, ByVal strConnectionString As String, Optional ByVal blnMsgBoxAlert As Boolean = True) As Long
        Try
            Using objConnection As New SqlConnection(strConnectionString), objCommand As New SqlCommand(strQuery, objConnection)
                objConnection.Open()
                Return objCommand.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ReportSQLError("InsertSQLRecordQuery", ex, blnMsgBoxAlert)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns 1 when the statement ran without an exception and 0 otherwise.
    ''' </summary>
    Public Function UpdateSQLTabelQuery(ByVal strQuery As String, ByVal strConnectionString As String, Optional ByVal blnMsgBoxAlert As Boolean = True) As Integer
        Try
            Using objConnection As New SqlConnection(strConnectionString), objCommand As New SqlCommand(strQuery, objConnection)
                objConnection.Open()
                objCommand.CommandTimeout = 0
                objCommand.ExecuteNonQuery()
                Return 1
            End Using
        Catch ex As Exception
            ReportSQLError("UpdateSQLTabelQuery", ex, blnMsgBoxAlert)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Sets strSQlConnectionString to the log database: the source named by ApplicationSetup's
    ''' LogSourceId.
    ''' </summary>
    Public Sub GetLogSQLConnectionString()
        strSQlConnectionString = GetSqlconnectionString(GetSQLiteDataString("SELECT LogSourceId FROM ApplicationSetup", strConfigDBName) & "", False)
    End Sub

    Private Sub ReportSQLError(ByVal strFunction As String, ByVal ex As Exception, ByVal blnMsgBoxAlert As Boolean)
        If blnMsgBoxAlert Then
            MsgBox(ex.Message, MsgBoxStyle.Information)
        Else
            WriteErrorLogFile(strFunction & ": - " & ex.Message)
        End If
    End Sub
End Module
