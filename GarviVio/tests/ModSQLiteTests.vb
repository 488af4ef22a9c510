Imports System.IO
Imports GarviVio
Imports Xunit

Public Class ModSQLiteTests
    ''' <summary>
    ''' Each test gets a new configuration database built from the schema, so ids and row counts
    ''' start fresh.
    ''' </summary>
    Public Sub New()
        CreateConfigDatabase()
    End Sub

    <Fact>
    Public Sub ConfigurationDatabaseCallsGiveWhatTheirCommentsSay()
        ' When the database file opens, the connect check returns empty text; when it fails, it
        ' returns text ending in the path it tried.
        Assert.Equal(String.Empty, ConnectSQLiteDatbase())
        Assert.True(ConnectConfigDB())
        ' The insert returns the id of the new row, here 7 as given explicitly.
        Assert.Equal(7L, InsertSQLLiteRecordQuery("INSERT INTO Units (UnitId, UnitName) VALUES (7, 'Line7')", strConfigDBName, False))
        ' With no id given, SQLite assigns one above the highest existing id, so 8 follows 7.
        Assert.Equal(8L, InsertSQLLiteRecordQuery("INSERT INTO Units (UnitName) VALUES ('Line8')", strConfigDBName, False))
        ' The result is 1 although no row has UnitId 99, so it shows that the statement ran rather
        ' than how many rows changed; a failing statement gives 0.
        Assert.Equal(1, UpdateSQLLiteTabelQuery("UPDATE Units SET UnitCode = 'L' WHERE UnitId = 99", strConfigDBName, False))
        Assert.Equal(0, UpdateSQLLiteTabelQuery("UPDATE NoSuchTable SET x = 1", strConfigDBName, False))
        Dim dtUnits As DataTable = GetSQLiteDataTable("SELECT UnitName FROM Units ORDER BY UnitId", strConfigDBName, False)
        Assert.Equal({"Line7", "Line8"}, dtUnits.Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString))
        Assert.Equal("Line8", GetSQLiteDataString("SELECT UnitName FROM Units WHERE UnitId = 8", strConfigDBName))
        ' When no row matches, the result is empty text, not Nothing.
        Assert.Equal(String.Empty, GetSQLiteDataString("SELECT UnitName FROM Units WHERE UnitId = 9", strConfigDBName))
        ' Two statements in one string give one table each in the returned set.
        Dim dsData As DataSet = GetSQLLiteDataSet("SELECT * FROM Units; SELECT * FROM Shifts", strConfigDBName)
        Assert.Equal(2, dsData.Tables.Count)
        ' The returned reader is still open after the call, so the caller must dispose of it, as
        ' Using does here.
        Using objReader = GetSQLiteDataReader("SELECT UnitName FROM Units ORDER BY UnitId", strConfigDBName)
            Assert.True(objReader.Read())
            Assert.Equal("Line7", objReader.GetString(0))
        End Using
        ' The result is True for the configured database name and False for a name that was never
        ' created.
        Assert.True(DuplicateDataBase(strConfigDBName))
        Assert.False(DuplicateDataBase("Other.db"))
    End Sub

    <Fact>
    Public Sub AFailedQueryReturnsNothingAndHandsOnTheException()
        Dim objException As Exception = Nothing
        ' The optional exception argument receives the caught error, and its message names the
        ' missing table.
        Assert.Null(GetSQLiteDataTable("SELECT * FROM NoSuchTable", strConfigDBName, False, objException))
        Assert.Contains("NoSuchTable", objException.Message)
    End Sub

    <Fact>
    Public Sub AMissingFolderFailsToOpenWithItsPathInTheMessage()
        ' Nothing may be passed for the exception argument when the caller does not need the
        ' error.
        Assert.True(CheckSQLiteDatbaseConnectivity(strDBPath & strConfigDBName, String.Empty, Nothing))
        Dim objException As Exception = Nothing
        Assert.False(CheckSQLiteDatbaseConnectivity(Path.Combine(strDBPath, "missing", "Config.db"), String.Empty, objException))
        Assert.NotNull(objException)
        ' Pointing the shared folder at a missing directory makes later opens fail; the next
        ' test's constructor sets a fresh folder again.
        strDBPath = Path.Combine(strDBPath, "missing") & Path.DirectorySeparatorChar
        Assert.EndsWith(Path.Combine("missing", "Config.db"), ConnectSQLiteDatbase())
        Assert.False(ConnectConfigDB())
    End Sub

    <Fact>
    Public Sub TheReportFormTableHasItsColumnsWithTotalEventDurationAsTimeSpan()
        CreateReportFormDataTable()
        ' The form table is created with 50 columns and no rows; callers add the single row
        ' themselves.
        Assert.Equal(50, ReportFormDataTable.Columns.Count)
        Assert.Equal(GetType(TimeSpan), ReportFormDataTable.Columns("TotalEventDuration").DataType)
        Assert.Equal(GetType(String), ReportFormDataTable.Columns("Sub_UnitId").DataType)
        Assert.Equal(0, ReportFormDataTable.Rows.Count)
    End Sub

    <Fact>
    Public Sub ApplicationSetupCountsTheConfiguredTagsAndTellsTheVersion()
        ' Both inserts run as one script, and the two tag rows make the configured count 2.
        UpdateSQLLiteTabelQuery("INSERT INTO ApplicationSetup (ApplicationVersion) VALUES ('1.1.0.0'); INSERT INTO Tag_Configuration (TagName) VALUES ('A'), ('B')", strConfigDBName, False)
        CheckApplicationSetup(False)
        Assert.Equal(2, intConfiguredTagCount)
        Assert.Equal(1, ApplicationSetup_DT.Rows.Count)
        ' A known version returns its own text, and an unknown one gives empty text.
        Assert.Equal("1.1.0.0", CheckApplicationVersion(Report_Application_Version.V_1_1_0_0))
        Assert.Equal(String.Empty, CheckApplicationVersion("2.0.0.0"))
    End Sub
End Class
