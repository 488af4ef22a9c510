Imports System.IO
Imports GarviVio
Imports Xunit

''' <summary>
''' Report schedules run as the task scheduler starts them, on the daily log report of TestConfig
''' with historian data from two days ago on; mail goes to the SMTP server run-tests.sh starts.
''' </summary>
Public Class ReportScheduleTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test gets its own program
    ''' folder and configuration database, and the rows one test inserts never reach another.
    ''' </summary>
    Private ReadOnly objProgram As New ProgramRun(1)
    ''' <summary>
    ''' Every schedule names this folder as its FolderPath. Nothing in the tests creates it, so if
    ''' it is missing after a run, no report was written.
    ''' </summary>
    Private ReadOnly strOutput As String = Path.Combine(objProgram.Folder, "Out")

    Public Sub New()
        ' 60 * 24 * 3 = 4320, the number of minutes in three days.
        WriteArchive(objProgram.Folder, Today.AddDays(-2), 60 * 24 * 3)
        ' Config asserts that the insert returns 1, so these statements are sent in a single call.
        ' The SMTP port is taken from SMTP_PORT, or 2525 when that variable is unset.
        objProgram.Config(DailyLogReport() & "INSERT INTO Reports_Modules (ReportType, ModuleName) VALUES ('DL', 'Data Log');" &
                          "INSERT INTO Units (UnitId, UnitName, UnitCode) VALUES (1, 'Line1', 'L1'), (2, 'Line2', 'L2');" &
                          "INSERT INTO SMTP_Config (SMTPAddress, SMTPPort, SMTPEmail, SMTPAuthentication, SMTPSSL, SMTPSignature) VALUES ('127.0.0.1', " & If(Environment.GetEnvironmentVariable("SMTP_PORT"), "2525") & ", 'reports@example.com', '0', '0', 'Plant reporting')")
    End Sub

    ''' <summary>
    ''' Each strDetails entry is the SQL value list "UnitId, LogIntervalType, LogInterval", for
    ''' example "'1', 'm', '60'", and each becomes one detail row of schedule 1. EmailOption is "1"
    ''' only when an address is given. The subject carries that address, so a test can pick out its
    ''' own mail in the shared SMTP log.
    ''' </summary>
    Private Sub Schedule(ByVal strType As String, ByVal strReportType As String, ByVal dtLast As Date, ByVal strEmail As String, ParamArray strDetails() As String)
        ' The 10:00:00 time of ScheduleDateTime is the one that later appears in report file names
        ' (_100000) and in the stored LastScheduleExecDate.
        objProgram.Config("INSERT INTO Reports_Schedule (ScheduleId, ScheduleName, ReportIds, ReportType, ScheduleType, ScheduleDateTime, DataDays, LastScheduleExecDate, CreateDate, FolderPath, EmailOption, EmailAddress, EmailSubject, EmailContent) " &
                          "VALUES (1, 'Log', '1', '" & strReportType & "', '" & strType & "', '2026-01-01 10:00:00', 1, '" & TranslateDate(dtLast) & "', date('now'), '" & strOutput & "', '" & If(strEmail = String.Empty, "0", "1") & "', '" & strEmail & "', 'Daily log " & strEmail & "', 'Attached.')")
        For Each strDetail As String In strDetails
            objProgram.Config("INSERT INTO Reports_Schedule_Details (ScheduleId, UnitId, LogIntervalType, LogInterval) VALUES (1, " & strDetail & ")")
        Next
    End Sub

    ''' <summary>
    ''' pdftotext with -layout keeps each row of the report on one text line, so regular expressions
    ''' can anchor at the start of a row. The "-" argument sends the text to standard output.
    ''' </summary>
    Private Function PdfText(ByVal strName As String) As String
        Using objProcess As Process = Process.Start(New ProcessStartInfo("pdftotext", "-layout """ & Path.Combine(strOutput, strName) & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Return objProcess.StandardOutput.ReadToEnd
        End Using
    End Function

    <Fact>
    Public Sub EveryUnitsReportIsSavedMailedAndTheLastRunStored()
        ' A random database name keeps each run's E_Signature_Log table apart from those of
        ' earlier runs.
        Dim strSource As String = "Sign" & Guid.NewGuid.ToString("N").Substring(0, 8)
        ' The last run is yesterday and the schedule time is 10:00, so the daily report covers
        ' yesterday 10:00 to today 10:00. dtFrom is the start of that period.
        Dim dtFrom As Date = Today.AddDays(-1).AddHours(10)
        ' The SQL Server database gets one signature, by j.smith, for unit 1 and report 1,
        ' covering exactly the report period.
        UpdateSQLTabelQuery("CREATE TABLE E_Signature_Log (ESignatureLogId INTEGER PRIMARY KEY, FromDateTime TEXT, ToDateTime TEXT, UnitId TEXT, Sub_UnitId TEXT, ProductId TEXT, ShiftId TEXT, ReportId TEXT, LogDateTime TEXT, LoginName TEXT, UserComments TEXT);" &
                            "INSERT INTO E_Signature_Log (FromDateTime, ToDateTime, UnitId, ReportId, LoginName) VALUES ('" & TranslateDateTime(dtFrom) & "', '" & TranslateDateTime(dtFrom.AddDays(1)) & "', '1', '1', 'j.smith')", StandInConnectionString(strSource), False)
        ' This registers that database as source 9 and makes it the log source. It also turns on
        ' e-signature, with the value stored encrypted, and adds a cell to table 3 of report 1
        ' that holds a control of type 81.
        objProgram.Config("INSERT INTO Source_Config (SourceId, SourceAlias, SourceType, SourceServer, SourcePort, SourceDataBase, SourceAuthentication, SourceUserName, SourcePassword) VALUES (9, 'Log', 'SQL', '127.0.0.1', '" & SqlServerPort() & "', '" & strSource & "', 'S', 'sa', 'pw');" &
                          "UPDATE ApplicationSetup SET ESignature = '" & clsCryptography.Encrypt("Y") & "', ESignatureLevel = 1, LogSourceId = 9;" &
                          "INSERT INTO Reports_Tables_Cells (CellId, ReportId, TableId, RowNo, ColumnNo, CellWidth) VALUES (15, 1, 3, 0, 1, 1);" &
                          "INSERT INTO Reports_Tables_Cells_Controls (ControlId, ReportId, CellId, ControlType, ControlFonts) VALUES (15, 1, 15, 81, 'Arial, 9pt')")
        ' A unique address makes sure the assertions below match only this run's mail.
        Dim strMail As String = "ops" & Guid.NewGuid.ToString("N").Substring(0, 8) & "@example.com"
        ' This is a daily schedule with two details, one for unit 1 and one for unit 2, both
        ' logged at a 60-minute interval.
        Schedule("D", "DL", Today.AddDays(-1), strMail, "'1', 'm', '60'", "'2', 'm', '60'")
        ' The argument "1" is the schedule id. Run returns True only if the program exits with
        ' code 0 within 120 seconds.
        Assert.True(objProgram.Run("1"))
        ' Each unit gets its own file, named after the UnitName and ending with the period start.
        ' For example, yesterday 10:00 gives "yyyyMMdd_100000.pdf".
        Dim strStamp As String = dtFrom.ToString("yyyyMMdd") & "_100000.pdf"
        Dim strLine1 As String = PdfText("Daily Log_Line1_" & strStamp)
        Assert.Contains(TranslateDateTime(dtFrom.AddDays(1)), strLine1)
        ' The period end, dtFrom + 24 h, must start a line and be followed by a number, which
        ' means it heads a data row and is not only printed in a header.
        Assert.Matches("(?m)^\s*" & TranslateDateTime(dtFrom.AddHours(24)) & "\s+\d", strLine1)
        Assert.Contains("j.smith", strLine1)
        ' The signature belongs to unit 1 only, so the Line2 report must not show it.
        Assert.DoesNotContain("j.smith", PdfText("Daily Log_Line2_" & strStamp))
        ' The stored last run moves forward one day, from yesterday to today at the schedule time.
        Assert.Equal(TranslateDate(Today) & " 10:00:00", objProgram.ConfigValue("SELECT LastScheduleExecDate FROM Reports_Schedule"))
        Dim strSmtpLog As String = File.ReadAllText(Environment.GetEnvironmentVariable("SMTP_LOG"))
        Assert.Contains("Subject: Daily log " & strMail, strSmtpLog)
        ' The Line2 PDF must appear by file name in an attachment header of the captured mail.
        Assert.Contains("name=""Daily Log_Line2_" & strStamp & """", strSmtpLog)
    End Sub

    <Theory>
    <InlineData("W")>
    <InlineData("M")>
    <InlineData("Y")>
    Public Sub EachScheduleTypeReportsItsPeriod(ByVal strType As String)
        ' The last run is set exactly one period ago: 7 days, 1 month or 1 year.
        Dim dtLast As Date = If(strType = "W", Today.AddDays(-7), If(strType = "M", Today.AddMonths(-1), Today.AddYears(-1)))
        ' For W and Y, the period starts at the last-run date at 10:00. For M, it starts at
        ' midnight on the first day of the month before the last run. For example, if today is 15
        ' March, dtLast is 15 February, so the period runs from 1 January 00:00 to 1 February
        ' 00:00.
        Dim dtFrom As Date = dtLast.AddHours(10), dtTo As Date
        If strType = "W" Then
            dtTo = dtFrom.AddDays(7)
        ElseIf strType = "M" Then
            dtFrom = New Date(dtLast.AddMonths(-1).Year, dtLast.AddMonths(-1).Month, 1)
            dtTo = dtFrom.AddMonths(1)
        Else
            dtTo = dtFrom.AddYears(1)
        End If
        Schedule(strType, "DL", dtLast, String.Empty, "'1', 'm', '1440'")
        Assert.True(objProgram.Run("1"))
        ' The file name takes the period start including its time, so a monthly report ends with
        ' "_000000.pdf".
        Dim strText As String = PdfText("Daily Log_Line1_" & dtFrom.ToString("yyyyMMdd_HHmmss") & ".pdf")
        Assert.Matches(TranslateDateTime(dtFrom) & "\s+" & TranslateDateTime(dtTo), strText)
    End Sub

    <Fact>
    Public Sub AMonthlyScheduleReportsEachElapsedMonthInTurn()
        ' With the last run two months back, two whole months have elapsed, and each must be
        ' reported in its own file.
        Dim dtLast As Date = Today.AddMonths(-2)
        Schedule("M", "DL", dtLast, String.Empty, "'1', 'm', '1440'")
        Assert.True(objProgram.Run("1"))
        ' For example, if today is 15 March, dtLast is 15 January, and the reports expected are
        ' for December and January.
        For Each dtMonth As Date In {dtLast.AddMonths(-1), dtLast}
            Dim dtFrom As New Date(dtMonth.Year, dtMonth.Month, 1)
            Assert.Matches(TranslateDateTime(dtFrom) & "\s+" & TranslateDateTime(dtFrom.AddMonths(1)), PdfText("Daily Log_Line1_" & dtFrom.ToString("yyyyMMdd_HHmmss") & ".pdf"))
        Next
        ' After both months are reported, the last run becomes the first of the current month at
        ' the schedule time.
        Assert.Equal(TranslateDate(New Date(Today.Year, Today.Month, 1)) & " 10:00:00", objProgram.ConfigValue("SELECT LastScheduleExecDate FROM Reports_Schedule"))
    End Sub

    <Fact>
    Public Sub AFailingPassIsLoggedAndTheRunEndsWithoutAReport()
        Schedule("D", "DL", Today.AddDays(-1), String.Empty, "'1', 'm', '60'")
        ' With DataDays NULL, processing fails. The run must still exit with code 0 and log the
        ' error.
        objProgram.Config("UPDATE Reports_Schedule SET DataDays = NULL")
        Assert.True(objProgram.Run("1", 60))
        Assert.Contains("ERROR PROCESSING :- ", objProgram.ScheduleLog)
        ' This restores DataDays but removes a column the tag query reads, so the failure moves to
        ' the tag-details step.
        objProgram.Config("UPDATE Reports_Schedule SET DataDays = 1; ALTER TABLE Tag_Configuration DROP COLUMN TagGroup")
        Assert.True(objProgram.Run("1", 60))
        Assert.Contains("GETTING TAG DETAILS", objProgram.ScheduleLog)
        ' Neither failing run may write a report or advance the stored last run.
        Assert.False(Directory.Exists(strOutput))
        Assert.Equal(TranslateDate(Today.AddDays(-1)), objProgram.ConfigValue("SELECT LastScheduleExecDate FROM Reports_Schedule"))
    End Sub

    <Fact>
    Public Sub AScheduleIdWithNoScheduleIsLoggedAndTheRunEnds()
        ' No schedule with id 99 exists, so the program only logs that fact and exits with code 0.
        Assert.True(objProgram.Run("99", 30))
        Assert.Contains("SCHEDULE DATA NOT CONFIGURED FOR ID:- 99", objProgram.ScheduleLog)
    End Sub

    <Fact>
    Public Sub AShiftScheduleReportsEveryShiftAsAWorkbookWhenTheOutputIsNotPdf()
        ' The Night shift crosses midnight. All reports are switched to XLSX output.
        objProgram.Config("INSERT INTO Shifts (ShiftName, FromTime, ToTime) VALUES ('Day', '06:00:00', '18:00:00'), ('Night', '18:00:00', '06:00:00'); UPDATE Reports SET ReportOutput = 'XLSX'")
        Schedule("D", "SH", Today.AddDays(-1), String.Empty)
        Assert.True(objProgram.Run("1"))
        Dim strDate As String = Today.AddDays(-1).ToString("yyyyMMdd")
        ' There is one workbook per shift, named after the shift and its start time. Both lists
        ' are sorted so the comparison does not depend on the order of the directory listing.
        Assert.Equal({"Daily Log_Day_" & strDate & "_060000.xlsx", "Daily Log_Night_" & strDate & "_180000.xlsx"}, Directory.GetFiles(strOutput).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
    End Sub
End Class
