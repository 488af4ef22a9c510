Imports System.IO
Imports GarviVio

''' <summary>
''' A configuration database made from the schema in a new temporary folder, set as the one the
''' program uses.
''' </summary>
Public Module TestConfig
    Public Function CreateConfigDatabase() As String
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), "garvivio-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(strFolder)
        strDBPath = strFolder & Path.DirectorySeparatorChar
        strConfigDBName = "Config.db"
        strDBPassword = String.Empty
        UpdateSQLLiteTabelQuery(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ConfigDatabase.sql")), strConfigDBName, False)
        Return strFolder
    End Function

    ''' <summary>
    ''' A connection string to a new catalog on the SQL Server stand-in that run-tests.sh starts.
    ''' </summary>
    Public Function StandInConnectionString(ByVal strCatalog As String) As String
        Return "Data Source=127.0.0.1," & SqlServerPort() & ";Initial Catalog=" & strCatalog & ";User ID=sa;password=pw;"
    End Function

    Public Function SqlServerPort() As String
        Return If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "14330")
    End Function
End Module
