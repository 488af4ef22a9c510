Imports System.IO
Imports GarviVio
Imports Xunit

''' <summary>
''' Backup schedules of two sources on the SQL Server stand-in, each with the custom function
''' LogBackup recording the message it is given.
''' </summary>
Public Class BackupScheduleTests
    Private ReadOnly objProgram As New ProgramRun(1)
    Private ReadOnly strBackups As String = Path.Combine(objProgram.Folder, "Backups")
    ''' <summary>
    ''' Each name gets a random eight-hex suffix. xUnit builds a new class instance for every test,
    ''' so every test runs against two fresh databases.
    ''' </summary>
    Private ReadOnly strDatabases() As String = {"Bk" & Guid.NewGuid.ToString("N").Substring(0, 8), "Bk" & Guid.NewGuid.ToString("N").Substring(0, 8)}

    Public Sub New()
        Directory.CreateDirectory(strBackups)
        For intSource As Integer = 0 To 1
            ' Data_Log gets one row three days back and one three days ahead. The archive test
            ' relies on this spread to show which rows fall before the window's end. Messages
            ' collects whatever LogBackup is passed.
            UpdateSQLTabelQuery("CREATE TABLE Data_Log (LogDateTime TEXT, Value TEXT); CREATE TABLE Messages (Message TEXT);" &
                                "INSERT INTO Data_Log VALUES ('" & TranslateDateTime(Today.AddDays(-3)) & "', 'old'), ('" & TranslateDateTime(Today.AddDays(3)) & "', 'new')", StandInConnectionString(strDatabases(intSource)), False)
            UpdateSQLTabelQuery("CREATE PROCEDURE LogBackup @Message NVARCHAR(200) AS INSERT INTO Messages VALUES (@Message)", StandInConnectionString(strDatabases(intSource)), False)
            ' Only SourceIds 1 and 2 are configured, one for each database in order. An id such as
            ' 99 in a schedule therefore has no matching row.
            objProgram.Config("INSERT INTO Source_Config (SourceId, SourceAlias, SourceType, SourceServer, SourcePort, SourceDataBase, SourceAuthentication, SourceUserName, SourcePassword) VALUES (" &
                              (intSource + 1) & ", 'Source" & intSource & "', 'SQL', '127.0.0.1', '" & SqlServerPort() & "', '" & strDatabases(intSource) & "', 'S', 'sa', 'pw')")
        Next
    End Sub

    Private Sub Schedule(ByVal strReportType As String, ByVal strType As String, ByVal strSourceIds As String)
        ' The schedule is fixed at 23:00 with DataDays 1. The expected LogBackup messages and
        ' LastScheduleExecDate values in the tests below are all derived from this row.
        objProgram.Config("INSERT INTO Reports_Schedule (ScheduleId, ScheduleName, ReportIds, ReportType, ScheduleType, ScheduleDateTime, DataDays, CreateDate, FolderPath, CustomFunction) " &
                          "VALUES (1, 'Backup', '" & strSourceIds & "', '" & strReportType & "', '" & strType & "', '2026-01-01 23:00:00', 1, date('now'), '" & strBackups & "', 'LogBackup')")
    End Sub

    Private Function Values(ByVal strQuery As String, ByVal strDatabase As String) As String()
        ' Returns column 0 of each row as text. There is no ORDER BY, so callers depend on the
        ' order the rows come back in.
        Return GetSQLDataTable(strQuery, StandInConnectionString(strDatabase), False).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString).ToArray
    End Function

    <Fact>
    Public Sub EverySourceIsBackedUpTheOldFileRemovedAndTheCustomFunctionRun()
        Schedule("DB", "D", "1,99,2")
        Dim strOld As String = Path.Combine(strBackups, strDatabases(0) & "_" & TranslateDate(Now.AddDays(-2), "DDMMYYYY") & ".bak")
        File.WriteAllText(strOld, "old")
        Assert.True(objProgram.Run("1"))
        Assert.False(File.Exists(strOld))
        For Each strDatabase As String In strDatabases
            Dim strBackup As String = Path.Combine(strBackups, strDatabase & "_" & TranslateDate(Now, "DDMMYYYY") & ".bak")
            ' The backup is read back through GetSQLiteDataString under strDBPath, so the folder
            ' is set before each query. The count of 2 shows both Data_Log rows were copied.
            modDeclaration.strDBPath = strBackups & Path.DirectorySeparatorChar
            Assert.Equal("2", GetSQLiteDataString("SELECT COUNT(*) FROM Data_Log", Path.GetFileName(strBackup)))
            ' Exactly one message per database, so the missing id 99 does not stop source 2 from
            ' being processed.
            Assert.Equal({"Daily Database Backup Completed Successfully."}, Values("SELECT Message FROM Messages", strDatabase))
        Next
        Assert.Contains("UNABLE TO FIND SOURCE ID:- 99", objProgram.ScheduleLog)
        ' After a daily run at 23:00, the next execution is recorded as tomorrow at the same time.
        Assert.Equal(TranslateDate(Now.AddDays(1)) & " 23:00:00", objProgram.ConfigValue("SELECT LastScheduleExecDate FROM Reports_Schedule"))
        ' A run with "1,M" sends the message without the "Daily" prefix. It is checked as the
        ' newest row in the second database.
        Assert.True(objProgram.Run("1,M"))
        Assert.Equal("Database Backup Completed Successfully.", Values("SELECT Message FROM Messages", strDatabases(1)).Last)
    End Sub

    <Theory>
    <InlineData("M", "MMYYYY")>
    <InlineData("Y", "YYYY")>
    Public Sub BackupFilesAreStampedByTheSchedulesPeriod(ByVal strType As String, ByVal strStamp As String)
        Schedule("DB", strType, "1")
        Assert.True(objProgram.Run("1"))
        ' Exactly one file exists, so the stamp also proves that no daily-stamped copy was
        ' written. For example, type M gives a name ending in the MMYYYY stamp.
        Assert.Equal({strDatabases(0) & "_" & TranslateDate(Now, strStamp) & ".bak"}, Directory.GetFiles(strBackups).Select(Function(f) Path.GetFileName(f)))
    End Sub

    <Fact>
    Public Sub AnArchiveDeletesTheRowsUpToTheWindowsEnd()
        Schedule("DBT", "D", "2")
        ' The detail row names the table to archive (Data_Log) and its time column (LogDateTime).
        objProgram.Config("INSERT INTO Reports_Schedule_Details (ScheduleId, UnitId, Sub_UnitId) VALUES (1, 'Data_Log', 'LogDateTime')")
        Assert.True(objProgram.Run("1"))
        ' Only the row three days back is removed from source 2. Source 1 is not in the schedule,
        ' so both of its rows remain.
        Assert.Equal({"new"}, Values("SELECT Value FROM Data_Log", strDatabases(1)))
        Assert.Equal({"old", "new"}, Values("SELECT Value FROM Data_Log", strDatabases(0)))
        Assert.Equal({"Scheduled Archive Completed Successfully."}, Values("SELECT Message FROM Messages", strDatabases(1)))
        ' An archive records the end of the window as 23:59:59, unlike the 23:00 recorded by a
        ' plain backup.
        Assert.Equal(TranslateDate(Now.AddDays(1)) & " 23:59:59", objProgram.ConfigValue("SELECT LastScheduleExecDate FROM Reports_Schedule"))
    End Sub
End Class
