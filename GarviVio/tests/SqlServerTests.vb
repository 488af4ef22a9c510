Imports System.Data.SqlClient
Imports System.IO
Imports GarviVio
Imports Xunit

''' <summary>
''' Needs the SQL Server stand-in that run-tests.sh starts on SQLSERVER_PORT.
''' </summary>
Public Class SqlServerTests
    ''' <summary>
    ''' A random catalog name for each test instance keeps tests from sharing tables on the server.
    ''' </summary>
    Private ReadOnly strCatalog As String = "Plant" & Guid.NewGuid.ToString("N").Substring(0, 8)

    Public Sub New()
        CreateConfigDatabase()
    End Sub

    ''' <summary>
    ''' Adds a SQL source to the configuration; strSuffix is the catalog-name start to search for,
    ''' and the port defaults to SqlServerPort.
    ''' </summary>
    Private Sub AddSource(ByVal intSourceId As Integer, ByVal strDataBase As String, ByVal strSuffix As String, Optional ByVal strPort As String = Nothing, Optional ByVal strAuthentication As String = "S")
        InsertSQLLiteRecordQuery("INSERT INTO Source_Config (SourceId, SourceAlias, SourceType, SourceServer, SourcePort, SourceDataBase, SourceDataBase_Suffix, SourceAuthentication, SourceUserName, SourcePassword) VALUES (" &
                                 intSourceId & ", 'Source" & intSourceId & "', 'SQL', '127.0.0.1', '" & If(strPort, SqlServerPort()) & "', '" & strDataBase & "', '" & strSuffix & "', '" & strAuthentication & "', 'sa', 'pw')", strConfigDBName, False)
    End Sub

    <Fact>
    Public Sub TheSourcesConnectionStringOpensTheConfiguredDatabase()
        AddSource(1, strCatalog, "")
        ' The source id is passed as text.
        Dim strConnection As String = GetSqlconnectionString("1", False)
        ' The built string joins server and port with a comma and always sets Connect Timeout=0.
        Assert.Equal("Data Source=127.0.0.1," & SqlServerPort() & ";Initial Catalog=" & strCatalog & ";Persist Security Info=True;User ID=sa;password=pw;Connect Timeout=0;", strConnection)
        ' A successful statement that changes no rows still returns 1.
        Assert.Equal(1, UpdateSQLTabelQuery("CREATE TABLE CSV_Data (Id INTEGER PRIMARY KEY, Value TEXT)", strConnection, False))
        ' Here 2 equals both the number of rows inserted and the last id.
        Assert.Equal(2L, InsertSQLRecordQuery("INSERT INTO CSV_Data (Value) VALUES ('a'), ('b')", strConnection, False))
        Assert.Equal({"b"}, GetSQLDataTable("SELECT TOP 1 [Value] FROM [CSV_Data] ORDER BY Id DESC", strConnection, False).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString))
        ' An id with no matching source row gives empty text.
        Assert.Equal(String.Empty, GetSqlconnectionString("42", False))
    End Sub

    <Fact>
    Public Sub TheNewestDatabaseStartingWithTheSuffixWins()
        For Each strYear As String In {"2025", "2026"}
            ' The sleep keeps the two catalogs' creation times more than a second apart, so the
            ' _2026 catalog is the newer one.
            UpdateSQLTabelQuery("CREATE TABLE Marker (Id INTEGER)", StandInConnectionString(strCatalog & "_" & strYear), False)
            Threading.Thread.Sleep(1100)
        Next
        AddSource(2, strCatalog, strCatalog & "_")
        ' When a suffix is set, the newest catalog starting with it is chosen instead of the
        ' configured catalog name.
        Assert.Contains(";Initial Catalog=" & strCatalog & "_2026;", GetSqlconnectionString("2", False))
    End Sub

    <Fact>
    Public Sub AServerThatDoesNotAnswerGivesAnEmptyConnectionStringAndALoggedFailure()
        ' A Windows login, as a SQL login opens with Connect Timeout=0, which waits without limit.
        AddSource(3, strCatalog, "", "1", "W")
        ' Nothing listens on port 1, so the connect fails, and the failure is written to
        ' Schedule.txt with the source alias appended.
        Assert.Equal(String.Empty, GetSqlconnectionString("3", False))
        Dim strLog As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Log", "Schedule.txt"))
        Assert.Contains("CANNOT CONNECT TOSource3", strLog)
    End Sub

    <Fact>
    Public Sub SqlErrorsReturnNothingOrZeroAndHandOnTheSqlException()
        ' Errors come back through the optional argument as the provider's SqlException.
        Dim strConnection As String = StandInConnectionString(strCatalog)
        Dim objException As Exception = Nothing
        Assert.Null(GetSQLDataTable("SELECT * FROM NoSuchTable", strConnection, False, objException))
        Assert.IsType(Of SqlException)(objException)
        ' Failed updates and inserts return 0 instead of throwing.
        Assert.Equal(0, UpdateSQLTabelQuery("UPDATE NoSuchTable SET x = 1", strConnection, False))
        Assert.Equal(0L, InsertSQLRecordQuery("INSERT INTO NoSuchTable VALUES (1)", strConnection, False))
    End Sub

    <Fact>
    Public Sub TheLogConnectionIsTheSourceApplicationSetupNames()
        AddSource(4, strCatalog & "Log", "")
        ' LogSourceId in ApplicationSetup names the source that supplies the log connection.
        InsertSQLLiteRecordQuery("INSERT INTO ApplicationSetup (LogSourceId) VALUES (4)", strConfigDBName, False)
        ' Cleared first, so the assertion sees only the value this call sets.
        strSQlConnectionString = String.Empty
        GetLogSQLConnectionString()
        Assert.Contains(";Initial Catalog=" & strCatalog & "Log;", strSQlConnectionString)
    End Sub
End Class
