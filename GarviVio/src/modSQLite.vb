' Opens short-lived SQLite connections built from a shared folder path, a database file name and a
' password, and runs text queries through them. The helpers return a table, a single value, a
' reader, a data set, a success flag or a new row id. Each helper opens its own connection and
' closes it before returning, except the reader helper, whose connection closes with the reader.
' Failures go to a message box or to the error log, and callers get Nothing, an empty value or
' zero. GetSqlconnectionString links the two stores: it reads a source row from the configuration
' database and turns it into a tested SQL Server connection string.
Imports System.Data.SqlClient
Imports System.IO
Imports GarviVio
Imports System.Data.SQLite

Public Module modSQLite
#Region "SQLite Declaration"
    ''' <summary>
    ''' Module-level connection, adapter, data set and command are shared by the table, string and
    ''' reader helpers, and each call overwrites them with new objects.
    ''' </summary>
    Dim SQLiteConn As SQLiteConnection
    Dim MyDataAdapter As SQLiteDataAdapter
    Dim MyDataSet As DataSet
    Dim MyCommand As SQLiteCommand
    Dim adoCommand As SQLiteCommand = Nothing
    Dim Conn As SQLiteConnection = Nothing

    ''' <summary>
    ''' Also shared; these hold the suffix lookup query and its result inside
    ''' GetSqlconnectionString.
    ''' </summary>
    Dim MySQLDataTable As DataTable
    Dim strQuery As String

#End Region

#Region "SQLite - Db"
    ''' <summary>
    ''' Returns an empty string when the configuration database opens, otherwise the exception
    ''' message followed by a new line and the full file path it tried, so an empty result means
    ''' success.
    ''' </summary>
    Public Function ConnectSQLiteDatbase() As String
        Dim strErrDescription As String
        strErrDescription = String.Empty
        Try
            Dim objADOConn As SQLiteConnection

            objADOConn = New SQLiteConnection("data source =" & strDBPath & strConfigDBName & ";Password =" & strDBPassword, True)
            objADOConn.Open()
            If objADOConn.State = ConnectionState.Open Then
                objADOConn.Close()
                objADOConn.Dispose()
            End If

        Catch ex As Exception
            strErrDescription = ex.Message & vbNewLine & strDBPath & strConfigDBName
        End Try
        Return strErrDescription
    End Function
    ''' <summary>
    ''' Same open test as ConnectSQLiteDatbase, but it reports only True or False and discards the
    ''' error.
    ''' </summary>
    Public Function ConnectConfigDB() As Boolean
        Dim blnConnect As Boolean = False
        Try
            Dim objADOConn As SQLiteConnection

            objADOConn = New SQLiteConnection("data source =" & strDBPath & strConfigDBName & ";Password =" & strDBPassword)
            objADOConn.Open()
            If objADOConn.State = ConnectionState.Open Then
                objADOConn.Close()
                objADOConn.Dispose()
            End If
            ' Reached only when Open did not throw; any exception skips it and leaves the result
            ' False.
            blnConnect = True
        Catch ex As Exception

        End Try
        Return blnConnect
    End Function
#End Region

#Region "SQLite Class Function"
    ''' <summary>
    ''' Fills a data set from one query against the file strDBPath &amp; strActiveDB and returns its
    ''' first table. On failure the error goes to a message box, or to the error log when
    ''' blnMsgBoxAlert is False. The exception is stored in FuncEx and Nothing is returned. FuncEx
    ''' is never cleared on success, so callers that test it must pass it in as Nothing.
    ''' </summary>
    Public Function GetSQLiteDataTable(ByVal strQuery As String, ByVal strActiveDB As String, Optional ByVal blnMsgBoxAlert As Boolean = True, Optional ByRef FuncEx As Exception = Nothing) As DataTable
        Try

            SQLiteConn = New SQLiteConnection("data source =" & strDBPath & strActiveDB & ";Password =" & strDBPassword)

            SQLiteConn.Open()
            MyDataAdapter = New SQLiteDataAdapter(strQuery, SQLiteConn)
            MyDataAdapter.SelectCommand.CommandType = CommandType.Text
            MyDataSet = New DataSet
            MyDataAdapter.Fill(MyDataSet)
            Return MyDataSet.Tables(0)
        Catch ex As Exception
            If blnMsgBoxAlert Then
                MsgBox(ex.Message, MsgBoxStyle.Information)
            Else
                WriteErrorLogFile(ex.Message)
            End If
            FuncEx = ex
            Return Nothing
        Finally
            ' Runs on success too; the returned DataTable is disconnected, so it stays readable
            ' after the adapter is disposed and the connection closed.
            If Not IsNothing(MyDataAdapter) Then MyDataAdapter.Dispose()
            If Not IsNothing(SQLiteConn) Then
                If SQLiteConn.State = ConnectionState.Open Then SQLiteConn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the first column of the first row as text, for example "5" for a count query that
    ''' gives 5. It returns an empty string when there are no rows, and Nothing after an error,
    ''' which is always shown in a message box.
    ''' </summary>
    Public Function GetSQLiteDataString(ByVal strQuery As String, ByVal strActiveDB As String) As String
        Dim strValue As String = String.Empty
        Try

            SQLiteConn = New SQLiteConnection("data source =" & strDBPath & strActiveDB & ";Password =" & strDBPassword)

            SQLiteConn.Open()
            MyDataAdapter = New SQLiteDataAdapter(strQuery, SQLiteConn)
            MyDataAdapter.SelectCommand.CommandType = CommandType.Text
            MyDataSet = New DataSet
            MyDataAdapter.Fill(MyDataSet)
            If Not IsNothing(MyDataSet.Tables(0)) Then
                If MyDataSet.Tables(0).Rows.Count > 0 Then
                    ' A database NULL becomes an empty string through ToString, so it cannot be
                    ' told apart from the no-rows case.
                    strValue = MyDataSet.Tables(0).Rows(0).Item(0).ToString
                Else
                    strValue = String.Empty
                End If
            End If
            Return strValue
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information)
            Return Nothing
        Finally
            If Not IsNothing(MyDataAdapter) Then MyDataAdapter.Dispose()
            If Not IsNothing(SQLiteConn) Then
                If SQLiteConn.State = ConnectionState.Open Then SQLiteConn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' The caller owns the returned reader and must close or dispose it, because that is what
    ''' closes the connection.
    ''' </summary>
    Public Function GetSQLiteDataReader(ByVal strQuery As String, ByVal strActiveDB As String) As SQLiteDataReader
        Try
            SQLiteConn = New SQLiteConnection("data source =" & strDBPath & strActiveDB & ";Password =" & strDBPassword)
            SQLiteConn.Open()
            MyCommand = New SQLiteCommand(strQuery, SQLiteConn)
            ' The connection stays open for the reader and closes with it.
            Return MyCommand.ExecuteReader(CommandBehavior.CloseConnection)
        Catch ex As Exception
            ' Without a reader nothing else releases the command and the connection.
            If Not IsNothing(MyCommand) Then MyCommand.Dispose()
            If Not IsNothing(SQLiteConn) Then SQLiteConn.Dispose()
            MsgBox(ex.Message, MsgBoxStyle.Information)
            Return Nothing
        Finally
            If Not IsNothing(MyDataAdapter) Then MyDataAdapter.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Fills a data set with every result set the query returns, one table per SELECT, and returns
    ''' it; errors show a message box and return Nothing.
    ''' </summary>
    Public Function GetSQLLiteDataSet(strQuery As String, strActiveDb As String) As DataSet
        Dim sdaAdapter As SQLiteDataAdapter = Nothing
        Dim sqlConnection As SQLiteConnection = Nothing
        Dim sqlCommand As SQLiteCommand
        Dim dsData As DataSet = Nothing

        Try
            sqlConnection = New SQLiteConnection("Data Source =" & strDBPath & strActiveDb & ";Password =" & strDBPassword)
            sqlConnection.Open()
            sqlCommand = sqlConnection.CreateCommand()

            sqlCommand.CommandText = strQuery


            sdaAdapter = New SQLiteDataAdapter(sqlCommand)
            dsData = New DataSet()

            sdaAdapter.Fill(dsData)
            Return dsData
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information)
            Return Nothing
        Finally
            If Not IsNothing(sdaAdapter) Then sdaAdapter.Dispose()
            If Not IsNothing(dsData) Then dsData.Dispose()
            If Not IsNothing(sqlConnection) Then
                If sqlConnection.State = ConnectionState.Open Then sqlConnection.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Executes a statement and discards its scalar result. Returns 1 when execution did not throw
    ''' and 0 otherwise, so it does not report how many rows changed.
    ''' </summary>
    Public Function UpdateSQLLiteTabelQuery(ByVal strQuery As String, ByVal strActiveDb As String, Optional ByVal blnMsgBoxAlert As Boolean = True) As Integer
        Dim intRtn As Integer = 0
        Dim SQLConnection As SQLiteConnection = Nothing
        Dim command As SQLiteCommand = Nothing
        Try
            SQLConnection = New SQLiteConnection("data source =" & strDBPath & strActiveDb & ";Password =" & strDBPassword)
            SQLConnection.Open()

            command = New SQLiteCommand(strQuery, SQLConnection)
            command.CommandType = CommandType.Text
            command.ExecuteScalar()
            intRtn = 1
        Catch ex As Exception
            If blnMsgBoxAlert Then
                MsgBox(ex.Message, MsgBoxStyle.Information)
            Else
                WriteErrorLogFile(ex.Message)
            End If
        Finally
            If Not IsNothing(command) Then command.Dispose()
            If Not IsNothing(SQLConnection) Then
                If SQLConnection.State = ConnectionState.Open Then SQLConnection.Close()
            End If
        End Try
        Return intRtn
    End Function
    ''' <summary>
    ''' Runs an insert inside its own transaction and returns the rowid SQLite assigned, or 0 when
    ''' the statement fails. Because the connection is new, LastInsertRowId is 0 when the statement
    ''' inserted nothing. After a multi-row insert it is the rowid of the last row.
    ''' </summary>
    Public Function InsertSQLLiteRecordQuery(ByVal strQuery As String, ByVal strActiveDb As String, Optional ByVal blnMsgBoxAlert As Boolean = True) As Long
        Dim lngRtn As Long = 0
        Dim SQLConnection As SQLiteConnection = Nothing
        Dim command As SQLiteCommand = Nothing
        Dim transaction As SQLiteTransaction = Nothing
        Try
            SQLConnection = New SQLiteConnection("data source =" & strDBPath & strActiveDb & ";Password =" & strDBPassword)
            SQLConnection.Open()
            transaction = SQLConnection.BeginTransaction()
            command = New SQLiteCommand(strQuery, SQLConnection)
            command.CommandType = CommandType.Text
            command.ExecuteNonQuery()
            ' Read before Commit, while the same connection is still open, because the value
            ' belongs to this connection.
            lngRtn = SQLConnection.LastInsertRowId
            transaction.Commit()
        Catch ex As Exception
            ' Undoes partial writes when execution or commit fails.
            If Not transaction Is Nothing Then transaction.Rollback()
            If blnMsgBoxAlert Then
                MsgBox(ex.Message, MsgBoxStyle.Information)
            Else
                WriteErrorLogFile("InsertSQLLiteRecordQuery: - " & ex.Message)
            End If
        Finally
            If Not IsNothing(command) Then command.Dispose()
            If Not IsNothing(SQLConnection) Then
                If SQLConnection.State = ConnectionState.Open Then SQLConnection.Close()
            End If
            If Not transaction Is Nothing Then transaction.Dispose()
        End Try
        Return lngRtn
    End Function

    ''' <summary>
    ''' True when the file strDBPath &amp; strActiveDB already exists; the file is not opened or
    ''' inspected.
    ''' </summary>
    Public Function DuplicateDataBase(strActiveDB As String) As Boolean
        DuplicateDataBase = File.Exists(strDBPath & strActiveDB)
    End Function
#End Region

#Region "SQL"
    ''' <summary>
    ''' Looks up the Source_Config row whose SourceId equals strSQLID and builds a SQL Server
    ''' connection string from it. The string is stored in strSQlConnectionString and returned only
    ''' if a test open succeeds. An empty string is returned when the lookup fails, when no row
    ''' matches, or when the test connection fails.
    ''' </summary>
    Public Function GetSqlconnectionString(ByVal strSQLID As String, Optional ByVal blnMsgBoxAlert As Boolean = True, Optional ByRef FuncEx As Exception = Nothing) As String

        Dim strConnectionString As String = String.Empty

        Try

            Dim strLiteQuery As String
            Dim strDataBase As String = String.Empty
            ' Single quotes are doubled, so an id such as A'B becomes 'A''B' in the literal.
            strLiteQuery = "Select * from Source_Config where SourceId='" & Replace(strSQLID, "'", "''") & "'"

            ' Passes True, so lookup errors also appear in a message box whatever blnMsgBoxAlert
            ' says.
            Dim dtConnectionData As DataTable = GetSQLiteDataTable(strLiteQuery, strConfigDBName, True, FuncEx)
            If Not FuncEx Is Nothing Then
                WriteErrorLogFileXml("SQLite", String.Empty, "Source Information", String.Empty, clsCryptography.Encrypt(strLiteQuery), String.Empty, FuncEx.Message)
                Return strConnectionString
            End If
            ' From here on the variable is reused to hold the server part of the connection
            ' string.
            strLiteQuery = String.Empty

            If Not dtConnectionData Is Nothing AndAlso dtConnectionData.Rows.Count > 0 Then
                strDataBase = dtConnectionData.Rows(0).Item("SourceDataBase")


                ' 1433 is the default SQL Server port, so it is left out; any other port is
                ' appended after a comma, for example "server,1500".
                If dtConnectionData.Rows(0).Item("SourcePort").ToString = "1433" Then
                    strLiteQuery = dtConnectionData.Rows(0).Item("SourceServer")
                Else
                    strLiteQuery = dtConnectionData.Rows(0).Item("SourceServer").ToString & "," & dtConnectionData.Rows(0).Item("SourcePort").ToString
                End If

                ' Authentication code S selects a SQL login with the stored user name and
                ' password; any other value uses Windows integrated security.
                If dtConnectionData.Rows(0).Item("SourceAuthentication").ToString = "S" Then
                    strSQlConnectionString = "Data Source=" & strLiteQuery & ";Initial Catalog=" & strDataBase & ";Persist Security Info=True;User ID=" & dtConnectionData.Rows(0).Item("SourceUserName").ToString & ";password=" & dtConnectionData.Rows(0).Item("SourcePassword").ToString & ";Connect Timeout=0;"
                Else
                    strSQlConnectionString = "Data Source=" & strLiteQuery & ";Initial Catalog=" & strDataBase & ";Integrated Security=SSPI;persist security info=False;Trusted_Connection=Yes;"
                End If

                ' With a suffix, the target becomes the newest user database whose name starts
                ' with that suffix, found by querying through the master catalog; database_id > 4
                ' leaves out the four system databases.
                If dtConnectionData.Rows(0).Item("SourceDataBase_Suffix").ToString <> String.Empty Then

                    ' This Replace matches only because the catalog text was built just above from
                    ' the same strDataBase value.
                    strSQlConnectionString = strSQlConnectionString.Replace("Initial Catalog=" & strDataBase & ";", "Initial Catalog=Master;")
                    strQuery = "SELECT Top 1 Name from sys.databases where database_id > 4 and name like '" & Replace(dtConnectionData.Rows(0).Item("SourceDataBase_Suffix").ToString, "'", "''") & "%' order by create_date desc"
                    MySQLDataTable = GetSQLDataTable(strQuery, strSQlConnectionString, False, FuncEx)

                    ' Both branches log the encrypted connection string and query; only the
                    ' failure branch includes an error message.
                    If Not FuncEx Is Nothing Then
                        WriteErrorLogFileXml("Source", dtConnectionData.Rows(0).Item("SourceAlias").ToString, "Similar Source Information", clsCryptography.Encrypt(strSQlConnectionString), clsCryptography.Encrypt(strQuery), String.Empty, FuncEx.Message)
                    Else
                        WriteErrorLogFileXml("Source", dtConnectionData.Rows(0).Item("SourceAlias").ToString, "Similar Source Information", clsCryptography.Encrypt(strSQlConnectionString), clsCryptography.Encrypt(strQuery), String.Empty, String.Empty)

                    End If
                    ' With no match, or after a failed lookup, the configured SourceDataBase is
                    ' kept.
                    If Not MySQLDataTable Is Nothing AndAlso MySQLDataTable.Rows.Count > 0 Then
                        strDataBase = MySQLDataTable.Rows(0).Item("Name").ToString
                    Else
                        strDataBase = dtConnectionData.Rows(0).Item("SourceDataBase").ToString
                    End If
                    ' This replaces the catalog "Master" set above, and nothing else.
                    strSQlConnectionString = strSQlConnectionString.Replace("Initial Catalog=Master;", "Initial Catalog=" & strDataBase & ";")
                End If
                Try
                    ' The test open decides the result; strSQlConnectionString keeps the built
                    ' value even when this fails, but the function then returns an empty string.
                    Dim objSQLConnection As New SqlClient.SqlConnection(strSQlConnectionString)
                    objSQLConnection.Open()
                    objSQLConnection.Close()
                    strConnectionString = strSQlConnectionString
                Catch ex As Exception

                    WriteErrorLogFile("CANNOT CONNECT TO:- " & ex.Message)
                    If blnMsgBoxAlert Then
                        MsgBox(ex.Message, MsgBoxStyle.Information, "CANNOT CONNECT TO" & dtConnectionData.Rows(0).Item("SourceAlias").ToString)
                    Else
                        ' Without message boxes, the failure is also written to the schedule log.
                        UpdateScheduleLog("CANNOT CONNECT TO" & dtConnectionData.Rows(0).Item("SourceAlias").ToString & " : - " & ReplaceStr1(ex.Message), "Schedule")
                    End If

                    strConnectionString = String.Empty
                End Try

            End If

        Catch ex As Exception
            ' Any other error is only logged, for example an Item lookup on a column the row does
            ' not have, and the empty result is returned.
            WriteErrorLogFile("GetSqlconnectionString:- " & ex.Message)
        End Try
        Return strConnectionString
    End Function

#End Region
    ''' <summary>
    ''' Unlike the other helpers, strDBPath here is a parameter holding the full file path, with no
    ''' database name appended, and it hides the shared value of the same name. Returns False, with
    ''' the exception in OutEx, when the file cannot be opened.
    ''' </summary>
    Public Function CheckSQLiteDatbaseConnectivity(ByVal strDBPath As String, ByVal strDBPassword As String, ByRef OutEx As Exception) As Boolean
        Dim BlnCheck As Boolean = True
        Try
            Dim objADOConn As SQLiteConnection

            ''''' Open DB '''''''
            objADOConn = New SQLiteConnection("data source =" & strDBPath & ";Password =" & strDBPassword, True)
            objADOConn.Open()
            If objADOConn.State = ConnectionState.Open Then
                objADOConn.Close()
                objADOConn.Dispose()
            End If

        Catch ex As Exception
            OutEx = ex
            BlnCheck = False
        End Try
        Return BlnCheck
    End Function
End Module
