' Runs one stored report or backup schedule without a user and then exits. The process gets an
' argument such as "12,M", whose first field is a ScheduleId. Load captures the argument and
' starts tmrLoad, whose tick counts the periods since LastScheduleExecDate and handles each one in
' turn. A period either backs up SQL Server databases (types containing DB) or calls
' GenerateReport, once per shift for types containing SH. GenerateReport fills row 0 of
' ReportFormDataTable, builds tag and e-signature data, creates the report and hands it to
' MoveFile to copy and maybe email. Steps share state through fields and shared tables, so
' Reports_DT must be loaded before PopulateTagDataTable and MoveFile.
Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports Microsoft.Win32.TaskScheduler
Imports GarviVio.modDeclaration
Imports GarviVio.modGeneralFunctions
Imports GarviVio
Imports GarviVio.modStructures
Imports GarviVio.modSQLite
Imports GarviVio.clsCryptography
Imports GarviVio.modSQL
Imports GarviVio.clsCreateReport_1_1
Imports GarviVio.clsCreateReport
Imports GarviVio.modProjectFuntion
Imports DranoLor_BTR
''' <summary>
''' A form that acts as a one-shot batch job. Its fields carry state from one step to the next, so
''' most members depend on what earlier steps stored.
''' </summary>
Public NotInheritable Class Report_Schedule
    ''' <summary>
    ''' Holds the first command-line argument unchanged. It stays Nothing when no argument is given,
    ''' and Load then ends the process.
    ''' </summary>
    Private strArgumentsParameter As String
    Private strQuery As String
    ''' <summary>
    ''' Start of the next report window, as a date plus a time of day. It is rebuilt after every
    ''' period and saved back to Reports_Schedule after the last one.
    ''' </summary>
    Private strLastScheduleExecDate As String
    Private Reports_Schedule_DT As DataTable
    Private Reports_Modules_DT As DataTable
    Private Reports_Screen_Lookup_DT As DataTable
    Private Reports_Screen_DT As DataTable
    Private Temp_DT As DataTable
    Private Temp_1_DT As DataTable
    Private Reports_Schedule_Details_DT As DataTable
    Private Shifts_DT As DataTable
    ''' <summary>
    ''' Comma-split from the schedule's ReportIds column. For report types containing DB, the same
    ''' values are used as Source_Config SourceIds instead of report ids.
    ''' </summary>
    Private strReportIds() As String
    Private strArguments() As String
    ''' <summary>
    ''' Number of periods to process in this run, worked out from the schedule type. A value of 0 or
    ''' less means no period runs.
    ''' </summary>
    Private intScheduleLag As Integer
    Private intLagLoop As Integer
    ''' <summary>
    ''' Shared counter. GenerateReport uses it to walk the schedule detail rows, and BackupDatabase
    ''' reuses it to hold the result of the BACKUP statement.
    ''' </summary>
    Private intLoop As Integer
    Private intShiftLoop As Integer
    Private objReportViewer As Report_Viewer
    ''' <summary>
    ''' The From and To fields below bound the current period's window. BackupDatabase also reads
    ''' the To value as the cutoff when it purges rows.
    ''' </summary>
    Private strReportFilterFromDateTime As String
    Private strReportFilterToDateTime As String
    Private strScheduleDateTime As String
    Private strTagConfigIds As String
    ''' <summary>
    ''' Written by both MoveFile and BackupDatabase, and only valid until the next call to either
    ''' one.
    ''' </summary>
    Private strFileName As String
    Private strShiftFromDateTime As String
    Private strShiftToDateTime As String
    Private objBackgroundWorker As System.ComponentModel.BackgroundWorker
    Private SmtpServer As System.Net.Mail.SmtpClient
    Private mail As System.Net.Mail.MailMessage
    Private SMTP_Config_DT As DataTable
    Private Emailaddr() As String
    ''' <summary>
    ''' File name only, without the folder, used as the name of the email attachment.
    ''' </summary>
    Private strEmailFile As String
    Private objAttachment As System.Net.Mail.Attachment
    Private Source_Config_DT As DataTable
    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    ''' <summary>
    ''' Only the first command-line argument is read. The real work is deferred to tmrLoad so that
    ''' it runs after the form has finished loading.
    ''' </summary>
    Private Sub Report_Schedule_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        UpdateScheduleLog("CSV SCHEDULE LOADED: " & GarviVio.modGeneralFunctions.TranslateDateTime(Now()), "Schedule")
        Try
            strArgumentsParameter = Nothing
            For Each strArgument As String In My.Application.CommandLineArgs
                strArgumentsParameter = strArgument
                ' Enabling the timer here lets Load return before the schedule starts. Exit For
                ' ignores any further arguments.
                tmrLoad.Enabled = True
                Exit For
            Next
            ' End stops the process at once when no argument was passed. No report is made and
            ' nothing is written to the database.
            If strArgumentsParameter Is Nothing Then
                UpdateScheduleLog("REPORT SCHEDULE UNABLE TO FIND SCHEDULEID AS PARAMETER", "Schedule")
                End
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The timer is disabled first so the tick runs only once per process.
    ''' </summary>
    Private Sub tmrLoad_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrLoad.Tick
        tmrLoad.Enabled = False
        UpdateScheduleLog("REPORT SCHEDULE ON: " & GarviVio.modGeneralFunctions.TranslateDateTime(Now()) & " FOR:" & strArgumentsParameter, "Schedule")
        If strArgumentsParameter <> String.Empty Then
            ' strArguments(0) is the ScheduleId. strArguments(1), when present and equal to "M",
            ' only changes the message that BackupDatabase passes to clsBackup_Custom.
            strArguments = strArgumentsParameter.Split(CChar(","))
        End If
        ' Val reads the leading number of the first field, so "12,M" gives ScheduleId 12 and a
        ' non-numeric id gives 0.
        Reports_Schedule_DT = GetSQLiteDataTable("Select * from Reports_Schedule Where ScheduleId=" & Val(strArguments(0)), strConfigDBName, False)
        ' Either failure below ends the process with a log line: a null table means the query
        ' failed, and zero rows means the id is not configured.
        If Reports_Schedule_DT Is Nothing Then
            UpdateScheduleLog("UNABLE TO GET SCHEDULE DETAILS FOR ID:- " & strArgumentsParameter, "Schedule")
            End
        End If
        If Reports_Schedule_DT.Rows.Count = 0 Then
            UpdateScheduleLog("SCHEDULE DATA NOT CONFIGURED FOR ID:- " & strArgumentsParameter, "Schedule")
            End
        End If
        ' When strApplicationLicense equals "NL", a schedule whose CreateDate is more than 7 days
        ' before today deletes its own scheduled task, found by ScheduleName, and ends.
        If strApplicationLicense = "NL" Then
            If DateDiff(DateInterval.Day, CDate(TranslateDate(Reports_Schedule_DT.Rows(0)("CreateDate"))), CDate(TranslateDate(Now()))) > 7 Then
                DeleteTask(CStr(Reports_Schedule_DT.Rows(0)("ScheduleName")))
                End
            End If
        End If
        UpdateScheduleLog("SCHEDULE LOG STARTED FOR " & Reports_Schedule_DT.Rows(0)("ScheduleName"), "Schedule")
        ' Only row 0 of the schedule table is used from here on. Every later step reads its
        ' settings from that row.
        strReportIds = Reports_Schedule_DT.Rows(0)("ReportIds").ToString.Split(CChar(","))
        ' Appending "" turns DBNull into an empty string, so a schedule that has never run skips
        ' this step. The start is the last run's date joined to the time of day in
        ' ScheduleDateTime.
        If Reports_Schedule_DT.Rows(0)("LastScheduleExecDate") & "" <> String.Empty Then
            strLastScheduleExecDate = TranslateDate(Reports_Schedule_DT.Rows(0)("LastScheduleExecDate")) & " " & TranslateTime(Reports_Schedule_DT.Rows(0)("ScheduleDateTime"))
        End If
        ' DateDiff counts calendar boundaries between date-only values. With a last run on the 3rd
        ' and today the 6th, a "D" schedule gets lag 3. A "M" schedule whose last run was the 31st
        ' gets lag 1 on the next day, the 1st. "ww" counts week boundaries crossed.
        If Reports_Schedule_DT.Rows(0)("ScheduleType") = "D" Then
            intScheduleLag = DateDiff(DateInterval.Day, CDate(TranslateDate(strLastScheduleExecDate)), CDate(TranslateDate(Now())))
        ElseIf Reports_Schedule_DT.Rows(0)("ScheduleType") = "W" Then
            intScheduleLag = DateDiff("ww", CDate(TranslateDate(strLastScheduleExecDate)), CDate(TranslateDate(Now())))
        ElseIf Reports_Schedule_DT.Rows(0)("ScheduleType") = "M" Then
            intScheduleLag = DateDiff(DateInterval.Month, CDate(TranslateDate(strLastScheduleExecDate)), CDate(TranslateDate(Now())))
        ElseIf Reports_Schedule_DT.Rows(0)("ScheduleType") = "Y" Then
            intScheduleLag = DateDiff(DateInterval.Year, CDate(TranslateDate(strLastScheduleExecDate)), CDate(TranslateDate(Now())))
        End If
        ' The lag is logged before the DB override below, so the log shows the value worked out
        ' from the dates.
        UpdateScheduleLog(intScheduleLag, "Schedule")
        ' Backup types always make exactly one pass, starting at today's date, whatever the stored
        ' last run date is.
        If Reports_Schedule_DT.Rows(0)("ReportType").ToString.Contains("DB") Then
            intScheduleLag = 1
            strLastScheduleExecDate = TranslateDate(Now())
        End If
        ' ApplicationSetup_DT and SMTP_Config_DT are loaded once for all periods.
        ' GetESignatureData reads row 0 of the first, and SendEmail reads row 0 of the second.
        KillAcrobat()
        CreateReportFormDataTable()
        ApplicationSetup_DT = GetSQLiteDataTable("Select * from ApplicationSetup", strConfigDBName, False)
        SMTP_Config_DT = GetSQLiteDataTable("Select * from SMTP_Config", strConfigDBName, False)
        ' Each pass handles one period, oldest first. The Try keeps a failed period from stopping
        ' the later ones, but it still counts as done.
        For intLagLoop = 1 To intScheduleLag
            Try
                strReportFilterFromDateTime = TranslateDateTime(strLastScheduleExecDate)
                If Reports_Schedule_DT.Rows(0)("ScheduleType") = "D" Then
                    ' A daily window lasts DataDays days. For example, a From of the 5th at 06:00
                    ' with DataDays 1 gives a To of the 6th at 06:00.
                    strReportFilterToDateTime = TranslateDateTime(DateAdd(DateInterval.Day, CDbl(Reports_Schedule_DT.Rows(0)("DataDays")), CDate(strReportFilterFromDateTime)))
                ElseIf Reports_Schedule_DT.Rows(0)("ScheduleType") = "W" Then
                    strReportFilterToDateTime = TranslateDateTime(DateAdd(DateInterval.Day, 7, CDate(strReportFilterFromDateTime)))
                ElseIf Reports_Schedule_DT.Rows(0)("ScheduleType") = "M" Then
                    If Not Reports_Schedule_DT.Rows(0)("ReportType").ToString.Contains("DB") Then
                        ' A monthly report covers the whole calendar month before the window
                        ' start. First the end is moved one month back. The start then becomes the
                        ' 1st of that month, and the end becomes 00:00 on the 1st of the next month,
                        ' so the last day is covered. For a start on the 5th of April, the window
                        ' is 1 March 00:00 to 1 April 00:00.
                        strReportFilterToDateTime = TranslateDateTime(DateAdd(DateInterval.Month, -1, CDate(strReportFilterFromDateTime)))
                        strReportFilterFromDateTime = TranslateDateTime(New Date(CDate(strReportFilterToDateTime).Year, CDate(strReportFilterToDateTime).Month, 1))
                        strReportFilterToDateTime = TranslateDateTime(New Date(CDate(strReportFilterToDateTime).Year, CDate(strReportFilterToDateTime).Month, Date.DaysInMonth(CDate(strReportFilterToDateTime).Year, CDate(strReportFilterToDateTime).Month)).AddDays(1))
                    Else
                        ' For monthly backup types the window has zero length (To equals From).
                        ' For DBT schedules that To value becomes the purge cutoff in
                        ' BackupDatabase.
                        strReportFilterToDateTime = TranslateDateTime(strReportFilterFromDateTime)
                    End If
                ElseIf Reports_Schedule_DT.Rows(0)("ScheduleType") = "Y" Then
                    ' A yearly window runs exactly one year from its start.
                    strReportFilterToDateTime = TranslateDateTime(DateAdd(DateInterval.Year, 1, CDate(strReportFilterFromDateTime)))
                End If
                ' DB and DBT types run backups. Types containing SH make one report per shift, and
                ' all other types make one report for the whole window.
                If Reports_Schedule_DT.Rows(0)("ReportType").ToString.Contains("DB") Then
                    BackupDatabase()
                ElseIf Reports_Schedule_DT.Rows(0)("ReportType").ToString.Contains("SH") Then
                    ' Each row of Shifts gives its own window. It starts on the date of the period
                    ' start at the shift's FromTime, and GetShiftEndDate works out the end from
                    ' FromTime and ToTime. The shift row is passed on so GenerateReport can fill
                    ' the shift fields.
                    Shifts_DT = GetSQLiteDataTable("SELECT * FROM Shifts", strConfigDBName, True)
                    For intShiftLoop = 0 To Shifts_DT.Rows.Count - 1
                        strShiftFromDateTime = TranslateDate(strReportFilterFromDateTime) & " " & Shifts_DT.Rows(intShiftLoop)("FromTime")
                        strShiftToDateTime = GetShiftEndDate(strShiftFromDateTime, CStr(Shifts_DT.Rows(intShiftLoop)("FromTime")), CStr(Shifts_DT.Rows(intShiftLoop)("ToTime")))
                        GenerateReport(strShiftFromDateTime, strShiftToDateTime, Shifts_DT.Rows(intShiftLoop))
                    Next
                Else
                    GenerateReport(strReportFilterFromDateTime, strReportFilterToDateTime, Nothing)
                End If
                ' The next window starts one minute after this window ends. Its time of day is
                ' then replaced by the ScheduleDateTime time, or by 23:59:59 for DBT, so each
                ' period begins at the configured time. A monthly report's window is the month
                ' before its start, so its next start is one month later still.
                strLastScheduleExecDate = DateAdd(DateInterval.Minute, 1, CDate(strReportFilterToDateTime))
                If Reports_Schedule_DT.Rows(0)("ScheduleType") = "M" AndAlso Not Reports_Schedule_DT.Rows(0)("ReportType").ToString.Contains("DB") Then strLastScheduleExecDate = DateAdd(DateInterval.Month, 1, CDate(strLastScheduleExecDate))
                strLastScheduleExecDate = TranslateDateTime(strLastScheduleExecDate)
                If Reports_Schedule_DT.Rows(0)("ReportType").ToString.Contains("DBT") Then
                    strLastScheduleExecDate = TranslateDate(strLastScheduleExecDate) & " " & "23:59:59"
                Else
                    strLastScheduleExecDate = TranslateDate(strLastScheduleExecDate) & " " & TranslateTime(Reports_Schedule_DT.Rows(0)("ScheduleDateTime"))
                End If
                ' The new start is saved only after the last pass. If the process stops, or the
                ' last pass throws before this line, the next run repeats every period from the
                ' old date.
                If intLagLoop = intScheduleLag Then
                    UpdateSQLLiteTabelQuery("Update Reports_Schedule Set LastScheduleExecDate='" & strLastScheduleExecDate & "' Where ScheduleId=" & Val(strArguments(0)), strConfigDBName, True)
                End If
            Catch ex As Exception
                ' This logs the report most recently loaded into Reports_DT, or the error when no
                ' report was loaded yet.
                UpdateScheduleLog("ERROR PROCESSING :- " & If(Reports_DT Is Nothing, ex.Message, Reports_DT.Rows(0)("ReportName")), "Schedule")
            End Try
        Next
        ' The form app closes once every period has been processed, including when the lag was 0
        ' or less and no pass ran.
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Fills Reports_Tag_DataTable with every tag of the current report, which is Reports_DT row 0.
    ''' It joins tags placed directly on controls with graph series tags, and each row is extended
    ''' with its source and table layout columns. UNION ALL pairs columns by position, so the two
    ''' SELECT lists must stay in the same order. ControlTagId lines up with GraphTagId and
    ''' ControlText with Series_Title.
    ''' </summary>
    Private Sub PopulateTagDataTable()
        Try
            Dim strGeneralQuery As String = String.Empty
            Dim strTagCB_Query As String = String.Empty
            Dim strTagGBCB_Query As String = String.Empty
            strQuery = "SELECT RTCCT.ControlTagId,RTCCT.TagConfigId,RTCCT.UnitId,ControlType,TagPath,TagId,TagGroup,RTCCT.ControlText,
            SC.*,RT.*,RTC.RowNo,RTC.ColumnNo,RT.ReportSection,RT.SummaryTableRows,SummarySectionDisplay
            FROM Reports_Tables_Cells_Controls_Tags RTCCT 
            INNER JOIN Reports_Tables_Cells_Controls RTCC ON  RTCCT.ControlId=RTCC.ControlId
            INNER JOIN Reports_Tables_Cells RTC ON RTCC.CellId = RTC.CellId
            INNER JOIN Reports_Tables RT ON RTC.TableId = RT.TableId
            INNER JOIN Tag_Configuration TC ON RTCCT.TagConfigId = TC.TagConfigId
            INNER JOIN Source_Config SC ON SC.SourceId=TC.SourceId
            WHERE RTCC.ReportId=" & Reports_DT.Rows(0)("ReportId") & " AND (RTCCT.TagConfigId NOT NULL OR RTCCT.TagConfigId <> 0)"

            ' Unit filter: Sub_UnitId takes precedence over UnitId. Tags whose UnitId is NULL, '0'
            ' or empty are always included as shared tags. With no unit set, only those shared
            ' tags are kept.
            If ReportFormDataTable.Rows(0)("Sub_UnitId") <> String.Empty Then
                strGeneralQuery &= " AND (RTCCT.UnitId=" & ReportFormDataTable.Rows(0)("Sub_UnitId") & "
                Or (RTCCT.UnitId  Is NULL Or RTCCT.UnitId='0' or RTCCT.UnitId='')" & ")"
            ElseIf ReportFormDataTable.Rows(0)("Sub_UnitId") = String.Empty And ReportFormDataTable.Rows(0)("UnitId") <> String.Empty Then
                strGeneralQuery &= " And (RTCCT.UnitId=" & ReportFormDataTable.Rows(0)("UnitId") & "
                Or (RTCCT.UnitId  Is NULL Or RTCCT.UnitId='0' or RTCCT.UnitId='')" & ")"
            Else
                strGeneralQuery &= " And (RTCCT.UnitId Is NULL Or RTCCT.UnitId ='0' or RTCCT.UnitId='')"
            End If
            strTagCB_Query &= " SELECT RTCCG.GraphTagId,RTCCG.TagConfigId,RTCCT.UnitId,ControlType,TagPath,TagId,TagGroup,RTCCG.Series_Title,
            SC.*,RT.*,RTC.RowNo,RTC.ColumnNo,RT.ReportSection,RT.SummaryTableRows,SummarySectionDisplay
            FROM Reports_Tables_Cells_Controls_Tags_Graph RTCCG 
            INNER JOIN Reports_Tables_Cells_Controls_Tags RTCCT ON RTCCT.ControlTagId=RTCCG.ControlTagId
            INNER JOIN Reports_Tables_Cells_Controls RTCC ON RTCC.ControlId=RTCCT.ControlId
            INNER JOIN Reports_Tables_Cells RTC ON RTC.CellId=RTCC.CellId
            INNER JOIN Reports_Tables RT ON RT.TableId=RTC.TableId
            INNER JOIN Tag_Configuration TC ON RTCCG.TagConfigId = TC.TagConfigId
           INNER JOIN Source_Config SC ON SC.SourceId=TC.SourceId
            WHERE RTCC.ReportId=" & Reports_DT.Rows(0)("ReportId") & " AND (RTCCG.TagConfigId NOT NULL OR RTCCG.TagConfigId <> 0)"

            ' The same unit rule is applied to the graph half of the union, through the parent
            ' control tag's UnitId.
            If ReportFormDataTable.Rows(0)("Sub_UnitId") <> String.Empty Then
                strTagGBCB_Query &= " AND (RTCCT.UnitId=" & ReportFormDataTable.Rows(0)("Sub_UnitId") & "
                Or (RTCCT.UnitId  IS NULL OR RTCCT.UnitId='0' or RTCCT.UnitId='')" & ")"
            ElseIf ReportFormDataTable.Rows(0)("Sub_UnitId") = String.Empty And ReportFormDataTable.Rows(0)("UnitId") <> String.Empty Then
                strTagGBCB_Query &= " AND  (RTCCT.UnitId=" & ReportFormDataTable.Rows(0)("UnitId") & "
                Or (RTCCT.UnitId  IS NULL OR RTCCT.UnitId='0' or RTCCT.UnitId='')" & ")"
            Else
                strTagGBCB_Query &= " AND (RTCCT.UnitId  IS NULL OR RTCCT.UnitId='0' or RTCCT.UnitId='')"
            End If
            ' The ORDER BY applies to the whole union, so direct and graph tags are mixed in
            ' table, row and column order.
            Dim strSQL As String = strQuery & strGeneralQuery & " UNION ALL " & strTagCB_Query & strTagGBCB_Query & " ORDER BY TableSrNo,RowNo,ColumnNo"
            Reports_Tag_DataTable = GetSQLiteDataTable(strSQL, strConfigDBName, False)
            ' When the unit filter matches nothing, both halves are re-run with only the shared,
            ' unitless tags.
            If Reports_Tag_DataTable.Rows.Count = 0 Then
                strGeneralQuery = " AND (RTCCT.UnitId  IS NULL OR RTCCT.UnitId='0' or RTCCT.UnitId='')"
                strTagGBCB_Query = " AND (RTCCT.UnitId  IS NULL OR RTCCT.UnitId='0' or RTCCT.UnitId='')"
                strSQL = strQuery & strGeneralQuery & " UNION ALL " & strTagCB_Query & strTagGBCB_Query & " ORDER BY TableSrNo,RowNo,ColumnNo"
                Reports_Tag_DataTable = GetSQLiteDataTable(strSQL, strConfigDBName, False)
            End If
        Catch ex As Exception
            ' The run is unattended: the error is logged and the pass fails, so no report is made
            ' without its tags.
            UpdateScheduleLog("GETTING TAG DETAILS: " & ex.Message, "Schedule")
            ' Throw passes the error up to GenerateReport, which has no handler of its own. The
            ' error is then logged by the per-period Catch in tmrLoad_Tick, and the remaining
            ' reports of that pass are skipped.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' For each report id, loads the report's definition tables into shared tables for the report
    ''' creator and writes the window into row 0 of ReportFormDataTable. With schedule detail rows,
    ''' one report is made per row, using that row's unit, product, tag and interval options and
    ''' clsCreateReport_1_1. Without detail rows, one report is made with default options through
    ''' clsCreateReport. MoveFile runs after each report is created.
    ''' </summary>
    Private Sub GenerateReport(strFromDateTime As String, strToDateTime As String, MyDataRow As DataRow)
        For intReportLoop As Integer = 0 To strReportIds.Length - 1
            Reports_DT = GetSQLiteDataTable("SELECT * FROM Reports where ReportId=" & strReportIds(intReportLoop), strConfigDBName, True)
            Reports_Tables_DT = GetSQLiteDataTable("SELECT * FROM Reports_Tables where ReportId=" & strReportIds(intReportLoop), strConfigDBName, True)
            Reports_Tables_Cells_DT = GetSQLiteDataTable("SELECT * FROM Reports_Tables_Cells where ReportId=" & strReportIds(intReportLoop), strConfigDBName, True)
            Reports_Tables_Cells_Controls_DT = GetSQLiteDataTable("SELECT * FROM Reports_Tables_Cells_Controls where ReportId=" & strReportIds(intReportLoop), strConfigDBName, True)
            Reports_Tables_Cells_Controls_Tags_DT = GetSQLiteDataTable("SELECT RTCCT.*,TC.TagName,TC.TagPath FROM Reports_Tables_Cells_Controls_Tags RTCCT Left Outer Join 
          Tag_Configuration TC on TC.TagConfigId=RTCCT.TagConfigId
          where ReportId=" & strReportIds(intReportLoop), strConfigDBName, True)
            Reports_Tables_Cells_Controls_Graph_DT = GetSQLiteDataTable("SELECT * FROM Reports_Tables_Cells_Controls_Tags_Graph where ReportId=" & strReportIds(intReportLoop), strConfigDBName, True)
            ' Reports_Modules_DT must have a row for the report's ReportType, because row 0 of it
            ' is read further down.
            Reports_Modules_DT = GetSQLiteDataTable("SELECT * FROM Reports_Modules where ReportType='" & Reports_DT.Rows(0)("ReportType") & "'", strConfigDBName, True)
            ' ReportFormDataTable acts as a single-row parameter record: every field below is
            ' written to Rows(0).
            If Not ReportFormDataTable Is Nothing Then
                If ReportFormDataTable.Rows.Count = 0 Then
                    ReportFormDataTable.Rows.Add()
                End If
            End If
            ReportFormDataTable.Rows(0)("FromDateTime") = TranslateDateTime(strFromDateTime)
            ReportFormDataTable.Rows(0)("ToDateTime") = TranslateDateTime(strToDateTime)
            ReportFormDataTable.Rows(0)("ReportId") = strReportIds(intReportLoop)
            ReportFormDataTable.Rows(0)("ReportType") = Reports_DT.Rows(0)("ReportType").ToString
            ReportFormDataTable.Rows(0)("ReportTypeTitle") = Reports_Modules_DT.Rows(0)("ModuleName") & ""
            ReportFormDataTable.Rows(0)("ReportName") = Reports_DT.Rows(0)("ReportAlias").ToString
            ReportFormDataTable.Rows(0)("ReportCode") = Reports_DT.Rows(0)("ReportCode").ToString
            ' The detail table is disposed and loaded again for each report id, even though the
            ' ScheduleId stays the same.
            If Not (Reports_Schedule_Details_DT Is Nothing) Then
                Reports_Schedule_Details_DT.Dispose()
            End If
            strQuery = "SELECT * FROM Reports_Schedule_Details WHERE ScheduleId=" & Reports_Schedule_DT.Rows(0)("ScheduleId")
            Reports_Schedule_Details_DT = GetSQLiteDataTable(strQuery, strConfigDBName, True)
            If Reports_Schedule_Details_DT IsNot Nothing AndAlso Reports_Schedule_Details_DT.Rows.Count > 0 Then
                ' Every field is cleared before it is filled, so a detail row with no unit,
                ' product or shift does not inherit values from the row before it.
                For intLoop = 0 To Reports_Schedule_Details_DT.Rows.Count - 1
                    ReportFormDataTable.Rows(0)("UnitId") = String.Empty
                    ReportFormDataTable.Rows(0)("Unit_Name") = String.Empty
                    ReportFormDataTable.Rows(0)("Unit_Code") = String.Empty
                    ReportFormDataTable.Rows(0)("Unit_Desc") = String.Empty
                    ' When the Units lookup finds no row, UnitId is kept but the name, code and
                    ' description stay empty.
                    If Reports_Schedule_Details_DT.Rows(intLoop)("UnitId") & "" <> String.Empty Then
                        ReportFormDataTable.Rows(0)("UnitId") = Reports_Schedule_Details_DT.Rows(intLoop)("UnitId") & ""
                        Temp_DT = GetSQLiteDataTable("SELECT * FROM Units WHERE UnitId=" & Reports_Schedule_Details_DT.Rows(intLoop)("UnitId"), strConfigDBName, True)
                        If Not Temp_DT Is Nothing AndAlso Temp_DT.Rows.Count > 0 Then
                            ReportFormDataTable.Rows(0)("Unit_Name") = Temp_DT.Rows(0)("UnitName") & ""
                            ReportFormDataTable.Rows(0)("Unit_Code") = Temp_DT.Rows(0)("UnitCode") & ""
                            ReportFormDataTable.Rows(0)("Unit_Desc") = Temp_DT.Rows(0)("UnitDesc") & ""
                        End If
                        If Not Temp_DT Is Nothing Then
                            Temp_DT.Dispose()
                        End If
                    End If
                    ReportFormDataTable.Rows(0)("Sub_UnitId") = String.Empty
                    ReportFormDataTable.Rows(0)("Sub_Unit_Name") = String.Empty
                    ReportFormDataTable.Rows(0)("Sub_Unit_Code") = String.Empty
                    ReportFormDataTable.Rows(0)("Sub_Unit_Desc") = String.Empty
                    ' The sub-unit is looked up in Units in the same way as the unit above.
                    If Reports_Schedule_Details_DT.Rows(intLoop)("Sub_UnitId") & "" <> String.Empty Then
                        ReportFormDataTable.Rows(0)("Sub_UnitId") = Reports_Schedule_Details_DT.Rows(intLoop)("Sub_UnitId") & ""
                        Temp_DT = GetSQLiteDataTable("SELECT * FROM Units WHERE UnitId=" & Reports_Schedule_Details_DT.Rows(intLoop)("Sub_UnitId"), strConfigDBName, True)
                        If Not Temp_DT Is Nothing AndAlso Temp_DT.Rows.Count > 0 Then
                            ReportFormDataTable.Rows(0)("Sub_Unit_Name") = Temp_DT.Rows(0)("UnitName") & ""
                            ReportFormDataTable.Rows(0)("Sub_Unit_Code") = Temp_DT.Rows(0)("UnitCode") & ""
                            ReportFormDataTable.Rows(0)("Sub_Unit_Desc") = Temp_DT.Rows(0)("UnitDesc") & ""
                        End If
                        If Not Temp_DT Is Nothing Then
                            Temp_DT.Dispose()
                        End If
                    End If
                    ReportFormDataTable.Rows(0)("ProductId") = String.Empty
                    ReportFormDataTable.Rows(0)("ProductName") = String.Empty
                    ReportFormDataTable.Rows(0)("ProductCode") = String.Empty
                    ' The product id is kept even when its lookup returns no row.
                    If Reports_Schedule_Details_DT.Rows(intLoop)("ProductId") & "" <> String.Empty Then
                        ReportFormDataTable.Rows(0)("ProductId") = Reports_Schedule_Details_DT.Rows(intLoop)("ProductId") & ""
                        Temp_DT = GetSQLiteDataTable("SELECT * FROM Products WHERE ProductId=" & Reports_Schedule_Details_DT.Rows(intLoop)("ProductId"), strConfigDBName, True)
                        If Not Temp_DT Is Nothing AndAlso Temp_DT.Rows.Count > 0 Then
                            ReportFormDataTable.Rows(0)("ProductName") = Temp_DT.Rows(0)("UnitName") & ""
                            ReportFormDataTable.Rows(0)("ProductCode") = Temp_DT.Rows(0)("UnitCode") & ""
                        End If
                        If Not Temp_DT Is Nothing Then
                            Temp_DT.Dispose()
                        End If
                    End If
                    ReportFormDataTable.Rows(0)("LogSection") = String.Empty
                    ReportFormDataTable.Rows(0)("TagConfigIds") = Reports_Schedule_Details_DT.Rows(intLoop)("TagConfigIds") & ""
                    ReportFormDataTable.Rows(0)("Tag_Name") = String.Empty
                    ReportFormDataTable.Rows(0)("BatchNo") = String.Empty
                    ReportFormDataTable.Rows(0)("BatchId") = String.Empty
                    ReportFormDataTable.Rows(0)("BatchStartTime") = String.Empty
                    ReportFormDataTable.Rows(0)("BatchEndTime") = String.Empty
                    ReportFormDataTable.Rows(0)("BatchEvents") = String.Empty
                    ReportFormDataTable.Rows(0)("BatchEvents_Text") = String.Empty
                    ReportFormDataTable.Rows(0)("BatchSize") = String.Empty
                    ReportFormDataTable.Rows(0)("ShiftId") = String.Empty
                    ReportFormDataTable.Rows(0)("ShiftName") = String.Empty
                    ReportFormDataTable.Rows(0)("ShiftStartTime") = String.Empty
                    ReportFormDataTable.Rows(0)("ShiftEndTime") = String.Empty
                    ' MyDataRow is Nothing outside shift runs. Reading it then throws, and the
                    ' empty Catch leaves the shift fields blank.
                    Try
                        If MyDataRow("ShiftId").ToString <> String.Empty Then
                            ReportFormDataTable.Rows(0)("ShiftId") = MyDataRow("ShiftId")
                            ReportFormDataTable.Rows(0)("ShiftName") = MyDataRow("ShiftName")
                            ReportFormDataTable.Rows(0)("ShiftStartTime") = strFromDateTime
                            ReportFormDataTable.Rows(0)("ShiftEndTime") = strToDateTime
                        End If
                    Catch ex As Exception
                    End Try
                    ' The display text and intLogInterval, in seconds, are set together. For
                    ' example, "m" with LogInterval 5 gives "5 (In Min)" and 300. "s" uses the
                    ' value as is, and any other type gives 1. Val turns a non-numeric minute
                    ' value into 0, while CInt throws on a non-numeric seconds value.
                    If Reports_Schedule_Details_DT.Rows(intLoop)("LogIntervalType") & "" = "m" Then
                        ReportFormDataTable.Rows(0)("LogInterval") = Reports_Schedule_Details_DT.Rows(intLoop)("LogInterval") & " (In Min)"
                        intLogInterval = Val(Reports_Schedule_Details_DT.Rows(intLoop)("LogInterval")) * 60
                    ElseIf Reports_Schedule_Details_DT.Rows(intLoop)("LogIntervalType") & "" = "s" Then
                        ReportFormDataTable.Rows(0)("LogInterval") = Reports_Schedule_Details_DT.Rows(intLoop)("LogInterval") & " (In Sec)"
                        intLogInterval = CInt(Reports_Schedule_Details_DT.Rows(intLoop)("LogInterval"))
                    Else
                        ReportFormDataTable.Rows(0)("LogInterval") = 1
                        intLogInterval = 1
                    End If
                    ReportFormDataTable.Rows(0)("CurrentUser") = "Auto Schedule"
                    ReportFormDataTable.Rows(0)("GraphFilterOption") = Reports_Schedule_Details_DT.Rows(intLoop)("GraphFilterOption") & ""
                    ReportFormDataTable.Rows(0)("AddOn1") = Reports_Schedule_Details_DT.Rows(intLoop)("AddOn1") & ""
                    ReportFormDataTable.Rows(0)("AddOn2") = Reports_Schedule_Details_DT.Rows(intLoop)("AddOn2") & ""
                    ReportFormDataTable.Rows(0)("AddOn3") = Reports_Schedule_Details_DT.Rows(intLoop)("AddOn3") & ""
                    ReportFormDataTable.Rows(0)("AddOn4") = Reports_Schedule_Details_DT.Rows(intLoop)("AddOn4") & ""
                    ReportFormDataTable.Rows(0)("AddOn5") = Reports_Schedule_Details_DT.Rows(intLoop)("AddOn5") & ""
                    ReportFormDataTable.Rows(0)("AddOn6") = Reports_Schedule_Details_DT.Rows(intLoop)("AddOn6") & ""
                    ReportFormDataTable.Rows(0)("AddOn7") = Reports_Schedule_Details_DT.Rows(intLoop)("AddOn7") & ""

                    ' The tag query and the e-signature lookup both read the fields just written
                    ' to row 0, so they must run after them and before the report is created.
                    PopulateTagDataTable()
                    GetESignatureData()

                    ' A new BackgroundWorker is created and disposed for each report created here.
                    objBackgroundWorker = New System.ComponentModel.BackgroundWorker
                    Dim objReportGenerate As New clsCreateReport_1_1
                    objReportGenerate.CreateReport(CLng(Reports_DT.Rows(0)("ReportId")), "R", objBackgroundWorker, True)
                    If Not (objBackgroundWorker Is Nothing) Then
                        objBackgroundWorker.Dispose()
                    End If
                    objReportGenerate = Nothing
                    ' MoveFile picks up whatever file is at pdfPath at this point.
                    MoveFile()
                Next
            Else
                ' With no detail rows, the report runs with blank unit, product and batch fields
                ' and fixed defaults.
                ReportFormDataTable.Rows(0)("UnitId") = String.Empty
                ReportFormDataTable.Rows(0)("Unit_Name") = String.Empty
                ReportFormDataTable.Rows(0)("Unit_Code") = String.Empty
                ReportFormDataTable.Rows(0)("Unit_Desc") = String.Empty
                ReportFormDataTable.Rows(0)("Sub_UnitId") = String.Empty
                ReportFormDataTable.Rows(0)("Sub_Unit_Name") = String.Empty
                ReportFormDataTable.Rows(0)("Sub_Unit_Code") = String.Empty
                ReportFormDataTable.Rows(0)("Sub_Unit_Desc") = String.Empty
                ReportFormDataTable.Rows(0)("ProductId") = String.Empty
                ReportFormDataTable.Rows(0)("ProductName") = String.Empty
                ReportFormDataTable.Rows(0)("ProductCode") = String.Empty
                ReportFormDataTable.Rows(0)("LogSection") = String.Empty
                ReportFormDataTable.Rows(0)("TagConfigIds") = String.Empty
                ReportFormDataTable.Rows(0)("Tag_Name") = strTagConfigIds
                ReportFormDataTable.Rows(0)("BatchNo") = String.Empty
                ReportFormDataTable.Rows(0)("BatchId") = String.Empty
                ReportFormDataTable.Rows(0)("BatchStartTime") = String.Empty
                ReportFormDataTable.Rows(0)("BatchEndTime") = String.Empty
                ReportFormDataTable.Rows(0)("BatchEvents") = String.Empty
                ReportFormDataTable.Rows(0)("BatchEvents_Text") = String.Empty
                ReportFormDataTable.Rows(0)("BatchSize") = String.Empty
                ReportFormDataTable.Rows(0)("ShiftId") = String.Empty
                ReportFormDataTable.Rows(0)("ShiftName") = String.Empty
                ReportFormDataTable.Rows(0)("ShiftStartTime") = String.Empty
                ReportFormDataTable.Rows(0)("ShiftEndTime") = String.Empty
                Try
                    If MyDataRow("ShiftId").ToString <> String.Empty Then
                        ReportFormDataTable.Rows(0)("ShiftId") = MyDataRow("ShiftId")
                        ReportFormDataTable.Rows(0)("ShiftName") = MyDataRow("ShiftName")
                        ReportFormDataTable.Rows(0)("ShiftStartTime") = strFromDateTime
                        ReportFormDataTable.Rows(0)("ShiftEndTime") = strToDateTime
                    End If
                Catch ex As Exception
                End Try
                ' The default interval is one minute, so intLogInterval is 60 seconds.
                ReportFormDataTable.Rows(0)("LogInterval") = "1 (In Min)"
                intLogInterval = 60
                ReportFormDataTable.Rows(0)("CurrentUser") = "Auto Schedule"
                ReportFormDataTable.Rows(0)("GraphFilterOption") = "DG"
                ReportFormDataTable.Rows(0)("AddOn1") = String.Empty
                ReportFormDataTable.Rows(0)("AddOn2") = String.Empty
                ReportFormDataTable.Rows(0)("AddOn3") = String.Empty
                ReportFormDataTable.Rows(0)("AddOn4") = String.Empty
                ReportFormDataTable.Rows(0)("AddOn5") = String.Empty
                ReportFormDataTable.Rows(0)("AddOn6") = String.Empty
                ReportFormDataTable.Rows(0)("AddOn7") = String.Empty

                PopulateTagDataTable()
                GetESignatureData()

                objBackgroundWorker = New System.ComponentModel.BackgroundWorker
                Dim objReportGenerate As New clsCreateReport
                objReportGenerate.CreateReport(CLng(Reports_DT.Rows(0)("ReportId")), "R", objBackgroundWorker)
                If Not (objBackgroundWorker Is Nothing) Then
                    objBackgroundWorker.Dispose()
                End If
                objReportGenerate = Nothing
                MoveFile()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Does nothing unless a file exists at pdfPath. The target name comes from SaveFile for the
    ''' schedule's FolderPath, and the folder is created if it is missing. Any error is logged and
    ''' the report counts as done.
    ''' </summary>
    Private Sub MoveFile()
        If File.Exists(pdfPath) Then
            Try
                If Not IO.Directory.Exists(Reports_Schedule_DT.Rows(0)("FolderPath")) Then
                    IO.Directory.CreateDirectory(CStr(Reports_Schedule_DT.Rows(0)("FolderPath")))
                End If
                strFileName = SaveFile(CStr(Reports_Schedule_DT.Rows(0)("FolderPath")))
                ' An empty name from SaveFile skips the copy and the email.
                If strFileName <> String.Empty Then
                    If File.Exists(strFileName) Then
                        ' This delete uses the name before the extension change, so for non-PDF
                        ' output the overwrite flag on File.Copy is what replaces an existing
                        ' .xlsx file.
                        File.Delete(strFileName)
                    End If
                    If Reports_DT.Rows(0)("ReportOutput").ToString.ToUpper <> "PDF" Then
                        ' Replace is case-sensitive here, so only a lowercase ".pdf" becomes
                        ' ".xlsx".
                        strFileName = Replace(strFileName, ".pdf", ".xlsx")
                    End If
                    File.Copy(pdfPath, strFileName, True)
                    ' Takes the last part after a backslash, so "Out\Daily.xlsx" gives
                    ' "Daily.xlsx" as the attachment name.
                    strEmailFile = strFileName.Split(CChar("\"))(strFileName.Split(CChar("\")).Length - 1)
                    ' Mail is sent only when EmailOption is exactly "1". Errors thrown by
                    ' SendEmail before its own Try are caught by the Catch below.
                    If Reports_Schedule_DT.Rows(0)("EmailOption") = "1" Then
                        SendEmail(strFileName)
                    End If
                End If
            Catch ex As Exception
                UpdateScheduleLog("UNABLE TO COPY FILE" & ex.Message, "Schedule")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Resets the e-signature level and log id to 0 first, so they stay 0 when the feature is off
    ''' or no log row matches.
    ''' </summary>
    Private Sub GetESignatureData()
        ReportFormDataTable.Rows(0)("ESignatureLevel") = 0
        ReportFormDataTable.Rows(0)("ESignatureLogId") = 0
        Reports_ESignature_Log = Nothing
        ' The ESignature setting is stored encrypted and must decrypt to "Y" for a lookup to run.
        If Decrypt(ApplicationSetup_DT.Rows(0)("ESignature")).ToString = "Y" Then
            ReportFormDataTable.Rows(0)("ESignatureLevel") = ApplicationSetup_DT.Rows(0)("ESignatureLevel")
            strQuery = "SELECT * FROM E_Signature_Log "
            ' A log row matches only on the exact window text, so shift windows and full-period
            ' windows have separate sign-offs.
            strQuery &= " WHERE FromDateTime='" & TranslateDateTime(ReportFormDataTable.Rows(0)("FromDateTime")) & "' AND ToDateTime='" & TranslateDateTime(ReportFormDataTable.Rows(0)("ToDateTime")) & "'"
            ' Same precedence as the tag filter: Sub_UnitId wins over UnitId. With neither set, no
            ' unit condition is added.
            If ReportFormDataTable.Rows(0)("Sub_UnitId") & "" <> String.Empty Then
                strQuery &= " AND Sub_UnitId=" & ReportFormDataTable.Rows(0)("Sub_UnitId")
            ElseIf ReportFormDataTable.Rows(0)("Sub_UnitId") & "" = String.Empty And ReportFormDataTable.Rows(0)("UnitId") & "" <> String.Empty Then
                strQuery &= " AND UnitId=" & ReportFormDataTable.Rows(0)("UnitId")
            End If
            If ReportFormDataTable.Rows(0)("ProductId") & "" <> String.Empty Then
                strQuery &= " AND ProductId=" & ReportFormDataTable.Rows(0)("ProductId")
            End If
            If ReportFormDataTable.Rows(0)("ShiftId") & "" <> String.Empty Then
                strQuery &= " AND ShiftId=" & ReportFormDataTable.Rows(0)("ShiftId")
            End If
            strQuery &= " AND ReportId='" & ReportFormDataTable.Rows(0)("ReportId") & "'"
            ' This lookup runs on strSQlConnectionString right after GetLogSQLConnectionString,
            ' not on the SQLite config database used elsewhere.
            GetLogSQLConnectionString()
            Reports_ESignature_Log = GetSQLDataTable(strQuery, strSQlConnectionString, False)
            If Not Reports_ESignature_Log Is Nothing AndAlso Reports_ESignature_Log.Rows.Count > 0 Then
                ' Only the first matching row's id is used. AcceptChanges then commits the pending
                ' row edits.
                ReportFormDataTable.Rows(0)("ESignatureLogId") = Reports_ESignature_Log.Rows(0)("ESignatureLogId")
                ReportFormDataTable.AcceptChanges()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns ControlVisibleText from a screen override row when one exists, otherwise the default
    ''' ControlVisible from the lookup row. CopyToDataTable throws when no rows match, so the
    ''' control code must exist in Reports_Screen_Lookup_DT. A missing override is caught and
    ''' treated as no override.
    ''' </summary>
    Private Function CheckControlVisibility(strControlType As String) As String
        Temp_DT = Reports_Screen_Lookup_DT.Select("ControlCode='" & strControlType & "'").CopyToDataTable
        Try
            Temp_1_DT = Reports_Screen_DT.Select("ReportScreenLockUpId=" & Temp_DT.Rows(0)("ReportScreenLockUpId")).CopyToDataTable
        Catch ex As Exception
            Temp_1_DT = Nothing
        End Try
        If (Not Temp_1_DT Is Nothing AndAlso Temp_1_DT.Rows.Count > 0) Then
            CheckControlVisibility = Temp_1_DT.Rows(0)("ControlVisibleText")
        Else
            CheckControlVisibility = Temp_DT.Rows(0)("ControlVisible").ToString
        End If
        If Not Temp_1_DT Is Nothing Then
            Temp_1_DT.Dispose()
        End If
        If Not (Temp_DT Is Nothing) Then
            Temp_DT.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Builds an SMTP client from row 0 of SMTP_Config and sends the copied report to the
    ''' schedule's recipients. A missing or empty config is only logged.
    ''' </summary>
    Private Sub SendEmail(strEmailFilePath As String)
        If SMTP_Config_DT Is Nothing Then
            UpdateScheduleLog("SMTP CONFIG NOT DEFINED", "Schedule")
            Exit Sub
        End If
        If SMTP_Config_DT.Rows.Count = 0 Then
            UpdateScheduleLog("SMTP CONFIG NOT CONFIGURED", "Schedule")
            Exit Sub
        End If
        SmtpServer = New SmtpClient()
        mail = New MailMessage()
        ' Credentials are set only when SMTPAuthentication is "1"; otherwise the client sends
        ' without credentials.
        If SMTP_Config_DT.Rows(0)("SMTPAuthentication").ToString = "1" Then
            SmtpServer.Credentials = New NetworkCredential(SMTP_Config_DT.Rows(0)("SMTPUserName").ToString, SMTP_Config_DT.Rows(0)("SMTPPassword").ToString)
        End If
        ' CInt throws on a non-numeric port. That error escapes this method before the Try and
        ' reaches the Catch in MoveFile.
        SmtpServer.Port = CInt(SMTP_Config_DT.Rows(0)("SMTPPort"))
        SmtpServer.Host = CStr(SMTP_Config_DT.Rows(0)("SMTPAddress"))
        If SMTP_Config_DT.Rows(0)("SMTPSSL").ToString = "1" Then
            SmtpServer.EnableSsl = True
        Else
            SmtpServer.EnableSsl = False
        End If
        ' Recipients are comma-separated. An empty entry, such as one left by a trailing comma,
        ' makes To.Add throw, so the mail is not sent and the error is logged.
        Emailaddr = Reports_Schedule_DT.Rows(0)("EmailAddress").ToString.Split(CChar(","))
        Try
            mail.From = New MailAddress((CStr(SMTP_Config_DT.Rows(0)("SMTPEmail"))), "System Email", System.Text.Encoding.UTF8)
            For Count = 0 To Emailaddr.Length - 1
                mail.To.Add(Emailaddr(Count))
            Next
            mail.Subject = Reports_Schedule_DT.Rows(0)("EmailSubject").ToString
            ' The body is EmailContent, then a blank line, then SMTPSignature.
            mail.Body = Reports_Schedule_DT.Rows(0)("EmailContent").ToString & ControlChars.NewLine & ControlChars.NewLine & SMTP_Config_DT.Rows(0)("SMTPSignature").ToString
            ' Asks the server for a notice only when delivery fails.
            mail.DeliveryNotificationOptions = DeliveryNotificationOptions.OnFailure
            ' A missing file still sends the mail, just without an attachment.
            If File.Exists(strEmailFilePath) Then
                objAttachment = New Net.Mail.Attachment(strEmailFilePath)
                objAttachment.Name = strEmailFile
                mail.Attachments.Add(objAttachment)
            End If
            SmtpServer.Send(mail)
        Catch ex As Exception
            UpdateScheduleLog("Error Sending Mail" & ControlChars.NewLine & ReplaceStr1(ex.Message), "Schedule")
        Finally
            ' The client, message and attachment are disposed whether sending worked or not.
            If Not (SmtpServer Is Nothing) Then
                SmtpServer.Dispose()
            End If
            If Not (mail Is Nothing) Then
                mail.Dispose()
            End If
            If Not (objAttachment Is Nothing) Then
                objAttachment.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Deletes a scheduled task from the root folder of the task scheduler. The name match is
    ''' case-insensitive. Returns "1" on success, including when no task matched, or the exception
    ''' message on failure.
    ''' </summary>
    Private Function DeleteTask(strTaskName As String) As String
        Dim strResult As String = "0"
        Dim taskService As TaskService
        Try
            taskService = New TaskService
            Dim objTask = taskService.RootFolder.GetTasks().Where(Function(p) p.Name.ToLower = strTaskName.ToLower()).FirstOrDefault
            If Not objTask Is Nothing Then
                taskService.RootFolder.DeleteTask(strTaskName)
            End If
            strResult = "1"
        Catch ex As Exception
            strResult = ex.Message
        Finally
            ' taskService stays Nothing when the constructor throws, hence the check before
            ' disposing it.
            If Not taskService Is Nothing Then
                taskService.Dispose()
            End If
        End Try
        DeleteTask = strResult
    End Function

    ''' <summary>
    ''' Each entry of strReportIds is a Source_Config SourceId. For each source it backs up the SQL
    ''' Server database to FolderPath. DB schedules also remove an old backup and may run a custom
    ''' function. DBT schedules then delete old rows from configured tables. Errors for one source
    ''' are logged and the loop moves on to the next source.
    ''' </summary>
    Private Sub BackupDatabase()
        UpdateScheduleLog("STARTED BACKUP DATABASE", "Schedule")
        Source_Config_DT = Nothing
        For intSourceLoop As Integer = 0 To strReportIds.Length - 1
            Try
                Source_Config_DT = GetSQLiteDataTable("SELECT * FROM Source_Config WHERE SourceId=" & strReportIds(intSourceLoop), strConfigDBName, False)
                If Source_Config_DT Is Nothing OrElse Source_Config_DT.Rows.Count = 0 Then
                    UpdateScheduleLog("UNABLE TO FIND SOURCE ID:- " & strReportIds(intSourceLoop), "Schedule")
                    Continue For
                End If
                ' The connection string is stored in the shared strSQlConnectionString field, so
                ' every query below runs on this source's server.
                strSQlConnectionString = GetSqlconnectionString(CStr(Source_Config_DT.Rows(0)("SourceId")), False)
                ' Only the exact type "DB" removes old files. DBT keeps every backup.
                If Reports_Schedule_DT.Rows(0)("ReportType") = "DB" Then
                    DeleteOldFile(Reports_Schedule_DT.Rows(0)("FolderPath").ToString, Source_Config_DT.Rows(0)("SourceDataBase").ToString, Reports_Schedule_DT.Rows(0)("ScheduleType").ToString)
                End If
                ' The file stamp comes from today's date, not from the window. D and W use the
                ' DDMMYYYY pattern, M uses MMYYYY and Y uses YYYY, so a second run in the same
                ' period reuses the same name.
                If Reports_Schedule_DT.Rows(0)("ScheduleType") = "D" Or Reports_Schedule_DT.Rows(0)("ScheduleType") = "W" Then
                    strFileName = Reports_Schedule_DT.Rows(0)("FolderPath").ToString & "\" & Source_Config_DT.Rows(0)("SourceDataBase").ToString & "_" & TranslateDate(Now(), "DDMMYYYY") & ".bak"
                ElseIf Reports_Schedule_DT.Rows(0)("ScheduleType") = "M" Then
                    strFileName = Reports_Schedule_DT.Rows(0)("FolderPath").ToString & "\" & Source_Config_DT.Rows(0)("SourceDataBase").ToString & "_" & TranslateDate(Now(), "MMYYYY") & ".bak"
                ElseIf Reports_Schedule_DT.Rows(0)("ScheduleType") = "Y" Then
                    strFileName = Reports_Schedule_DT.Rows(0)("FolderPath").ToString & "\" & Source_Config_DT.Rows(0)("SourceDataBase").ToString & "_" & TranslateDate(Now(), "YYYY") & ".bak"
                End If
                ' An existing file with the same stamp is removed first, so a rerun overwrites it.
                If File.Exists(strFileName) Then
                    Try
                        File.Delete(strFileName)
                    Catch ex As Exception
                        UpdateScheduleLog("BACKUP FILE DELETE: -" & ex.Message, "Schedule")
                    End Try
                End If
                ' BACKUP DATABASE runs on the SQL Server, so the disk path is resolved on that
                ' server's machine.
                strQuery = "BACKUP DATABASE [" & Source_Config_DT.Rows(0)("SourceDataBase") & "] TO DISK='" & strFileName & "'"
                intLoop = UpdateSQLTabelQuery(strQuery, strSQlConnectionString, False)
                ' A result of 1 from UpdateSQLTabelQuery counts as success. Any other value skips
                ' the custom function and the purge.
                If intLoop = 1 Then
                    If Reports_Schedule_DT.Rows(0)("ReportType") = "DB" AndAlso Reports_Schedule_DT.Rows(0)("CustomFunction") & "" <> String.Empty Then
                        ' Only the message text passed to clsBackup_Custom depends on the "M"
                        ' argument.
                        If strArguments.Length > 1 AndAlso strArguments(1).ToUpper = "M" Then
                            ' Creating the object is the whole call here; the instance is not
                            ' kept.
                            Dim objBackup_Custom As New clsBackup_Custom(CStr(Reports_Schedule_DT.Rows(0)("CustomFunction")), "Database Backup Completed Successfully.", strSQlConnectionString)
                        Else
                            Dim objBackup_Custom As New clsBackup_Custom(CStr(Reports_Schedule_DT.Rows(0)("CustomFunction")), "Daily Database Backup Completed Successfully.", strSQlConnectionString)
                        End If
                    End If
                    ' Rows are purged only when the backup file exists after the backup.
                    If File.Exists(strFileName) Then
                        Try
                            If Reports_Schedule_DT.Rows(0)("ReportType") = "DBT" Then
                                If Not (Reports_Schedule_Details_DT Is Nothing) Then
                                    Reports_Schedule_Details_DT.Dispose()
                                End If
                                strQuery = "SELECT * FROM Reports_Schedule_Details WHERE ScheduleId=" & Reports_Schedule_DT.Rows(0)("ScheduleId")
                                ' Each detail row gives a table name in UnitId and a date column
                                ' in Sub_UnitId.
                                Reports_Schedule_Details_DT = GetSQLiteDataTable(strQuery, strConfigDBName, True)
                                If Reports_Schedule_Details_DT.Rows.Count = 0 Then
                                    ' With no detail rows configured, every table in sys.Tables is
                                    ' listed, under the column name UnitId.
                                    Reports_Schedule_Details_DT = GetSQLDataTable("SELECT name as UnitId FROM sys.Tables Order By name", strSQlConnectionString, False)
                                End If
                                If Reports_Schedule_Details_DT.Rows.Count > 0 Then
                                    For intTableLoop As Integer = 0 To Reports_Schedule_Details_DT.Rows.Count - 1
                                        ' Deletes every row whose date column is at or before
                                        ' strReportFilterToDateTime, the To value of the current
                                        ' window.
                                        strQuery = "DELETE FROM [" & Reports_Schedule_Details_DT.Rows(intTableLoop)("UnitId") & "] WHERE " & Reports_Schedule_Details_DT.Rows(intTableLoop)("Sub_UnitId") & " <= '" & strReportFilterToDateTime & "'"
                                        UpdateSQLTabelQuery(strQuery, strSQlConnectionString, False)
                                    Next
                                End If
                                If Reports_Schedule_DT.Rows(0)("CustomFunction") & "" <> String.Empty Then
                                    Dim objBackup_Custom As New clsBackup_Custom(CStr(Reports_Schedule_DT.Rows(0)("CustomFunction")), "Scheduled Archive Completed Successfully.", strSQlConnectionString)
                                End If
                            End If
                        Catch ex As Exception
                            ' A purge failure is logged, and the backup file already made is kept.
                            UpdateScheduleLog("TRUNCATE DATABASE: -" & ex.Message, "Schedule")
                        End Try
                    End If
                End If

            Catch ex As Exception
                UpdateScheduleLog("BackupDatabase SourceId:-" & strReportIds(intSourceLoop) & " " & ex.Message, "Schedule")
            End Try
            ' The source table is disposed after each source, whether it failed or not.
            If Not (Source_Config_DT Is Nothing) Then
                Source_Config_DT.Dispose()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Deletes the one backup file stamped two periods before today, using the same naming scheme
    ''' as BackupDatabase, so the current and previous periods' files are kept. A missing file, or
    ''' an error, is logged or skipped without stopping the backup.
    ''' </summary>
    Private Sub DeleteOldFile(strFolderPath As String, strDBFileName As String, strScheduleType As String)
        Dim strFilePath As String = String.Empty
        Dim strFileDate As String = String.Empty
        Try
            If strScheduleType = "D" Or strScheduleType = "W" Then
                ' Only the single file stamped two periods back (two days, or two weeks) is
                ' deleted. Older stamps are never checked, so a missed run leaves that file in place.
                strFileDate = TranslateDate(DateAdd(DateInterval.Day, If(strScheduleType = "W", -14, -2), Now()), "DDMMYYYY")
            ElseIf strScheduleType = "M" Then
                ' Monthly: a run in May looks for the file stamped March of the same year.
                strFileDate = TranslateDate(DateAdd(DateInterval.Month, -2, Now()), "MMYYYY")
            ElseIf strScheduleType = "Y" Then
                ' Yearly: the file stamped two years back is removed.
                strFileDate = TranslateDate(DateAdd(DateInterval.Year, -2, Now()), "YYYY")
            End If
            ' For any other schedule type the stamp stays empty, so the path checked ends in
            ' "_.bak".
            strFilePath = strFolderPath & "\" & strDBFileName & "_" & strFileDate & ".bak"
            If File.Exists(strFilePath) Then
                File.Delete(strFilePath)
            End If
        Catch ex As Exception
            UpdateScheduleLog("OLD BACKUP FILE DELETE: -" & ex.Message, "Schedule")
        End Try
    End Sub
End Class
