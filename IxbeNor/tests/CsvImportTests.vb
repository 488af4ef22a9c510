Imports System.IO
Imports GarviVio
Imports Xunit

''' <summary>
''' CSV imports into CSV_Data on the SQL Server stand-in (SQLSERVER_PORT), from a folder or from
''' the FTP server run-tests.sh starts (FTP_PORT, FTP_ROOT, user plant).
''' </summary>
Public Class CsvImportTests
    ''' <summary>
    ''' A random catalog per test instance keeps each test's CSV_Data separate.
    ''' </summary>
    Private ReadOnly strCatalog As String = "Csv" & Guid.NewGuid.ToString("N").Substring(0, 8)
    Private ReadOnly strInput As String = Path.Combine(Path.GetTempPath(), "csv-" & Guid.NewGuid.ToString("N"))

    ''' <summary>
    ''' Configures source 1 as SQL_CSV with file record 5 and UnitId '7'. With no FTP URL, FilePath
    ''' is the local folder. Otherwise it is "/&lt;folder name&gt;/", a path relative to the FTP
    ''' root. CSV_Data gets an Id key, then UnitId, then the given columns.
    ''' </summary>
    Private Function Program(ByVal intType As Integer, ByVal strColumns As String, ByVal strDateTimeCol As String, ByVal strAction As String, ByVal strFtpUrl As String) As ProgramRun
        Directory.CreateDirectory(strInput)
        Dim objProgram As New ProgramRun(intType)
        objProgram.Config("INSERT INTO Source_Config (SourceId, SourceAlias, SourceType, SourceServer, SourcePort, SourceDataBase, SourceAuthentication, SourceUserName, SourcePassword, SourceFileAction, CSV_Separator, DateTimeCol) " &
                          "VALUES (1, 'Csv', 'SQL_CSV', '127.0.0.1', '" & SqlServerPort() & "', '" & strCatalog & "', 'S', 'sa', 'pw', '" & strAction & "', ',', '" & strDateTimeCol & "');" &
                          "INSERT INTO Source_Config_Files (SourceFileId, SourceId, UnitId, FilePath, FTP_URL, FTP_UserName, FTP_Password) VALUES (5, 1, '7', '" &
                          If(strFtpUrl = String.Empty, strInput, "/" & Path.GetFileName(strInput) & "/") & "', '" & strFtpUrl & "', 'plant', 'plant')")
        Assert.Equal(1, UpdateSQLTabelQuery("CREATE TABLE CSV_Data (Id INTEGER PRIMARY KEY, UnitId TEXT, " & strColumns & ")", StandInConnectionString(strCatalog), False))
        Return objProgram
    End Function

    ''' <summary>
    ''' Each row is ordered by Id and joined with "|" without the Id. For example, "7|2026-12-14
    ''' 10:00:00|21.5" is UnitId, then the file's values.
    ''' </summary>
    Private Function Imported() As String()
        Return GetSQLDataTable("SELECT * FROM CSV_Data ORDER BY Id", StandInConnectionString(strCatalog), False).Rows.Cast(Of DataRow).
            Select(Function(r) String.Join("|", r.ItemArray.Skip(1))).ToArray
    End Function

    <Fact>
    Public Sub RowsNewerThanTheLastImportGoIntoCsvData()
        Dim objProgram As ProgramRun = Program(2, "LogDateTime TEXT, Temp TEXT", "LogDateTime", "C", String.Empty)
        ' The second row is written day-first (14/12/2026). It is stored in the same yyyy-MM-dd
        ' form as the first row.
        File.WriteAllText(Path.Combine(strInput, "a.csv"), "LogDateTime,Temp" & vbLf & "2026-12-14 10:00:00,21.5" & vbLf & "14/12/2026 10:01:00,21.7" & vbLf)
        Assert.True(objProgram.Run("1"))
        Assert.Equal({"7|2026-12-14 10:00:00|21.5", "7|2026-12-14 10:01:00|21.7"}, Imported())
        ' The stored time is that of the newest row imported. A second run over the unchanged file
        ' adds nothing, because no row is newer.
        Assert.Equal("2026-12-14 10:01:00", objProgram.ConfigValue("SELECT LastDataLogDateTime FROM Source_Config_Files"))
        Assert.True(File.Exists(Path.Combine(strInput, "a.csv")))
        Assert.True(objProgram.Run("1"))
        Assert.Equal(2, Imported.Length)
        ' Only the 10:02 row is newer and valid. The "not a date" row is not stored, so the count
        ' becomes 3.
        File.AppendAllText(Path.Combine(strInput, "a.csv"), "2026-12-14 10:02:00,21.9" & vbLf & "not a date,0" & vbLf)
        Assert.True(objProgram.Run("1"))
        Assert.Equal("7|2026-12-14 10:02:00|21.9", Imported.Last)
        Assert.Equal(3, Imported.Length)
    End Sub

    ''' <summary>
    ''' Twelve files named in time order, two rows each from 01:00 to 12:30: the last time stored is
    ''' that of the last file by name, so a second run adds no row.
    ''' </summary>
    <Theory>
    <InlineData(2, "LogDateTime TEXT, Temp TEXT", "LogDateTime", "LogDateTime,Temp", " ")>
    <InlineData(4, "Date TEXT, Time TEXT, Temp TEXT", "Date", "Date,Time,Temp", ",")>
    Public Sub FilesAreReadInNameOrder(ByVal intType As Integer, ByVal strColumns As String, ByVal strDateTimeCol As String, ByVal strHeader As String, ByVal strSeparator As String)
        ' With type 2 the separator is a space, so date and time share one column. With type 4 it
        ' is a comma, so they land in separate Date and Time columns.
        Dim objProgram As ProgramRun = Program(intType, strColumns, strDateTimeCol, "C", String.Empty)
        For intFile As Integer = 1 To 12
            ' Two-digit names (log_01 to log_12) make name order match time order. File 12's
            ' second row, 12:30, is the newest time overall.
            File.WriteAllText(Path.Combine(strInput, "log_" & intFile.ToString("00") & ".csv"), strHeader & vbLf & "2026-12-14" & strSeparator & intFile.ToString("00") & ":00:00,1" & vbLf & "2026-12-14" & strSeparator & intFile.ToString("00") & ":30:00,2" & vbLf)
        Next
        Assert.True(objProgram.Run("1"))
        Assert.Equal(24, Imported.Length)
        Assert.Equal("2026-12-14 12:30:00", objProgram.ConfigValue("SELECT LastDataLogDateTime FROM Source_Config_Files"))
        Assert.True(objProgram.Run("1"))
        Assert.Equal(24, Imported.Length)
    End Sub

    ''' <summary>
    ''' Rows out of time order, and a row whose insert fails: the time stored is that of the newest
    ''' row inserted before the failure, so the next run takes the failed row again.
    ''' </summary>
    <Theory>
    <InlineData(2, "LogDateTime TEXT, Temp TEXT CHECK (Temp <> 'bad')", "LogDateTime", "LogDateTime,Temp", " ")>
    <InlineData(4, "Date TEXT, Time TEXT, Temp TEXT CHECK (Temp <> 'bad')", "Date", "Date,Time,Temp", ",")>
    Public Sub TheNewestRowInsertedIsStoredAndAFailedRowIsTakenAgain(ByVal intType As Integer, ByVal strColumns As String, ByVal strDateTimeCol As String, ByVal strHeader As String, ByVal strSeparator As String)
        Dim objProgram As ProgramRun = Program(intType, strColumns, strDateTimeCol, "C", String.Empty)
        ' The rows are 10:01, 10:00, 10:02 (bad) and 10:03. The CHECK rejects "bad", so the first
        ' run inserts 10:01 and 10:00 and stops before 10:03. It stores 10:01, the newest
        ' inserted, not the last inserted.
        Dim strRows As String = strHeader & vbLf & String.Join(vbLf, {"10:01:00,1", "10:00:00,0", "10:02:00,bad", "10:03:00,3"}.Select(Function(r) "2026-12-14" & strSeparator & r)) & vbLf
        File.WriteAllText(Path.Combine(strInput, "f.csv"), strRows)
        Assert.True(objProgram.Run("1"))
        Assert.Equal(2, Imported.Length)
        Assert.Equal("2026-12-14 10:01:00", objProgram.ConfigValue("SELECT LastDataLogDateTime FROM Source_Config_Files"))
        ' Once "bad" becomes "2", only 10:02 and 10:03 are newer than 10:01. The total goes from 2
        ' to 4, and 10:03 is stored.
        File.WriteAllText(Path.Combine(strInput, "f.csv"), strRows.Replace("bad", "2"))
        Assert.True(objProgram.Run("1"))
        Assert.Equal(4, Imported.Length)
        Assert.Equal("2026-12-14 10:03:00", objProgram.ConfigValue("SELECT LastDataLogDateTime FROM Source_Config_Files"))
    End Sub

    <Fact>
    Public Sub FilesAreMovedOrFetchedByFtp()
        Dim objProgram As ProgramRun = Program(2, "LogDateTime TEXT, Temp TEXT", "LogDateTime", "M", String.Empty)
        File.WriteAllText(Path.Combine(strInput, "b.csv"), "LogDateTime,Temp" & vbLf & "2026-12-14 11:00:00,30" & vbLf)
        Assert.True(objProgram.Run("1"))
        Assert.False(File.Exists(Path.Combine(strInput, "b.csv")))
        ' The FTP folder mirrors the input folder's name under FTP_ROOT. That way the "/<name>/"
        ' FilePath set below resolves to it on the server.
        Dim strFtpFolder As String = Path.Combine(Environment.GetEnvironmentVariable("FTP_ROOT"), Path.GetFileName(strInput))
        Directory.CreateDirectory(strFtpFolder)
        File.WriteAllText(Path.Combine(strFtpFolder, "c.csv"), "LogDateTime,Temp" & vbLf & "2026-12-14 12:00:00,31" & vbLf)
        objProgram.Config("UPDATE Source_Config_Files SET FTP_URL = 'ftp://127.0.0.1:" & Environment.GetEnvironmentVariable("FTP_PORT") & "', FilePath = '/" & Path.GetFileName(strInput) & "/'")
        Assert.True(objProgram.Run("1"))
        ' The first row came from the moved local file and the second from the FTP file. Both land
        ' under UnitId 7.
        Assert.Equal({"7|2026-12-14 11:00:00|30", "7|2026-12-14 12:00:00|31"}, Imported())
    End Sub

    <Fact>
    Public Sub BadArgumentsFoldersAndColumnsAreLogged()
        ' The table has three data columns but the file has two, so the mismatch is logged and
        ' nothing is imported.
        Dim objProgram As ProgramRun = Program(2, "LogDateTime TEXT, Temp TEXT, Extra TEXT", "LogDateTime", "C", String.Empty)
        File.WriteAllText(Path.Combine(strInput, "d.csv"), "LogDateTime,Temp" & vbLf & "2026-12-14 10:00:00,21.5" & vbLf)
        ' A non-numeric SourceId is logged, yet Run still returns True.
        Assert.True(objProgram.Run("x"))
        Assert.Contains("CSV SCHEDULE INVALID SourceId: x", objProgram.ScheduleLog)
        Assert.True(objProgram.Run("1"))
        Assert.Contains("SQL DB STRUTURE AND CSV FILE COL COUNT MISMATCH", objProgram.ScheduleLog)
        Assert.Empty(Imported())
        objProgram.Config("UPDATE Source_Config_Files SET FilePath = '" & strInput & "-missing'")
        Assert.True(objProgram.Run("1"))
        Assert.Contains(strInput & "-missing FOLDER NOT FOUND", objProgram.ScheduleLog)
        ' This program has no sources configured. Dropping Source_Config_Files makes the lookup
        ' itself fail, and that failure is logged.
        Dim objDateAndTime As New ProgramRun(4)
        objDateAndTime.Config("DROP TABLE Source_Config_Files")
        Assert.True(objDateAndTime.Run("1", 30))
        Assert.Contains("UNABLE TO FIND RECORDS FOR Source_Config_Files", objDateAndTime.ScheduleLog)
    End Sub

    <Fact>
    Public Sub DateAndTimeInTwoColumnsImportAsOneLogTime()
        Dim objProgram As ProgramRun = Program(4, "Date TEXT, Time TEXT, Temp TEXT", "Date", "C", String.Empty)
        File.WriteAllText(Path.Combine(strInput, "e.csv"), "Date,Time,Temp" & vbLf & "2026-12-14,10:00:00,21.5" & vbLf & "2026-12-14,10:01:00,21.7" & vbLf)
        Assert.True(objProgram.Run("1"))
        ' The Date column is stored as the date at midnight, and Time is kept as given. The stored
        ' last time (10:01:00) combines the two columns.
        Assert.Equal({"7|2026-12-14 00:00:00|10:00:00|21.5", "7|2026-12-14 00:00:00|10:01:00|21.7"}, Imported())
        Assert.Equal("2026-12-14 10:01:00", objProgram.ConfigValue("SELECT LastDataLogDateTime FROM Source_Config_Files"))
        File.AppendAllText(Path.Combine(strInput, "e.csv"), "2026-12-14,10:02:00,21.9" & vbLf)
        Assert.True(objProgram.Run("1"))
        Assert.Equal(3, Imported.Length)
        Assert.Equal("2026-12-14 10:02:00", objProgram.ConfigValue("SELECT LastDataLogDateTime FROM Source_Config_Files"))
    End Sub
End Class
