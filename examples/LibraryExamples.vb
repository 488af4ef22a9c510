Imports System.IO
Imports DranoLor
Imports GarviVio
Imports Microsoft.Win32.TaskScheduler

Partial Module Program
    ''' <summary>
    ''' A weekly and a monthly task with their next runs, then a report section copied to another
    ''' report in a configuration database made from the schema.
    ''' </summary>
    Private Sub DranoLorExample(ByVal strFolder As String)
        ' Set before any task is created; the listings further down read the Tasks folder under
        ' the same run folder.
        Environment.SetEnvironmentVariable("TASK_SCHEDULER_FOLDER", Path.Combine(strFolder, "Tasks"))
        ' The week days combine as flags, so the weekly task is set for Monday and Thursday.
        Dim objTasks As New clsScheduleTask With {.objDaysOfTheWeek = DaysOfTheWeek.Monday Or DaysOfTheWeek.Thursday}
        Console.WriteLine("CreateTask W: " & objTasks.CreateTask("W", "Weekly", "Weekly report", "1", Today.AddHours(6), True))
        Console.WriteLine("  next: " & objTasks.GetNextScheduleTaskDate("Weekly"))
        ' The same object is reused for the monthly task, so objDaysOfTheWeek from the weekly task
        ' is still set alongside the empty day list, blnLastDay and all months.
        objTasks.objDaysOfMonth = New Integer() {}
        objTasks.blnLastDay = True
        objTasks.objMonthsOfTheYear = MonthsOfTheYear.AllMonths
        Console.WriteLine("CreateTask M (last day): " & objTasks.CreateTask("M", "Monthly", "Monthly report", "2", Today.AddHours(23), True))
        Console.WriteLine("  next: " & objTasks.GetTaskSchedule("Monthly"))
        ' The folder is listed here and again after DeleteTask, so the two listings can be
        ' compared.
        Console.WriteLine("  task files: " & String.Join(", ", Directory.GetFiles(Path.Combine(strFolder, "Tasks")).Select(Function(f) Path.GetFileName(f))))
        Console.WriteLine("DeleteTask: " & objTasks.DeleteTask("Weekly") & ", left: " & String.Join(", ", Directory.GetFiles(Path.Combine(strFolder, "Tasks")).Select(Function(f) Path.GetFileName(f))))

        ' strDBPath and strConfigDBName are module-level settings, set before any database call
        ' below; the path ends in a separator so the database name can follow it directly.
        strDBPath = strFolder & Path.DirectorySeparatorChar
        strConfigDBName = "Config.db"
        ' The schema script from the application folder runs first, then seed rows: report 1 owns
        ' two PH tables, each with one cell holding one control, and control 2 has one tag with
        ' one graph entry; report 2 starts with nothing.
        UpdateSQLLiteTabelQuery(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ConfigDatabase.sql")) &
            "INSERT INTO Reports (ReportId, ReportName) VALUES (1, 'Daily'), (2, 'Weekly');
             INSERT INTO Reports_Tables (TableId, ReportId, ReportSection, TableSrNo) VALUES (1, 1, 'PH', 1), (2, 1, 'PH', 2);
             INSERT INTO Reports_Tables_Cells (CellId, ReportId, TableId, RowNo, ColumnNo) VALUES (1, 1, 1, 0, 0), (2, 1, 2, 0, 0);
             INSERT INTO Reports_Tables_Cells_Controls (ControlId, ReportId, CellId, ControlType, ControlText) VALUES (1, 1, 1, 380, 'Title'), (2, 1, 2, 120, 'Trend');
             INSERT INTO Reports_Tables_Cells_Controls_Tags (ControlTagId, ControlId, ReportId, TagConfigId) VALUES (1, 2, 1, 5);
             INSERT INTO Reports_Tables_Cells_Controls_Tags_Graph (GraphTagId, ControlTagId, ReportId, TagConfigId, Series_Title) VALUES (1, 1, 1, 5, 'TT101');", strConfigDBName, False)
        ' Copies report 1's PH section into report 2 and prints the returned result.
        Console.WriteLine("CopyReportSections 1 -> 2, PH: " & New CopySection().CopyReportSections(1, 2, "PH"))
        ' Each table is queried in parent-to-child order, so the tables, cells, controls, tags and
        ' graph rows of report 2 are shown together.
        For Each strTable As String In {"Reports_Tables", "Reports_Tables_Cells", "Reports_Tables_Cells_Controls", "Reports_Tables_Cells_Controls_Tags", "Reports_Tables_Cells_Controls_Tags_Graph"}
            Print(strTable & " of report 2:", GetSQLiteDataTable("SELECT * FROM " & strTable & " WHERE ReportId = 2", strConfigDBName, False))
        Next
    End Sub

    ''' <summary>
    ''' The four report tables on small logged tables, one row a second from 10:00:00.
    ''' </summary>
    Private Sub TorreNiaExample()
        Dim dtLog As New DataTable
        dtLog.Columns.Add("LogDateTime", GetType(DateTime))
        For Each strColumn As String In {"[Recipe]", "[Proc]", "[Phase]", "[Comm]", "[Mode]"}
            dtLog.Columns.Add(strColumn, GetType(String))
        Next
        Dim strRows() As String = {"A0P100", "A0P101", "A1P101", "B1P101", "B1P101", "B1P101", "B1P101", "C1P101", "C1P201", "C1P202", "C1P212", "C1P212",
                                   "C1P202", "C0P205", "C0P205", "C0P205", "C1P202", "C1P209", "C1P201"}
        For intRow As Integer = 0 To strRows.Length - 1
            Dim strRow As String = strRows(intRow)
            ' Each code string packs one row: character 0 is Recipe, 1 is Proc, 2 and 3 are Phase,
            ' 4 is Comm and 5 is Mode, so "C1P212" gives C, 1, P2, 1, 2.
            dtLog.Rows.Add(#12/14/2026 10:00:00 AM#.AddSeconds(intRow), strRow(0), strRow(1), strRow.Substring(2, 2), strRow(4), strRow(5))
        Next
        ' Each call gets its own copy of dtLog.
        Print("GetRecipeRecords ""2"":", Global.TorreNia.TorreNia.GetRecipeRecords(dtLog.Copy, "[Recipe]", "2"))
        Print("GetProcessTable ""Proc,5|Phase,-1,1|Comm"":", Global.TorreNia.TorreNia.GetProcessTable(dtLog.Copy, "Proc,5|Phase,-1,1|Comm", 60))
        Print("GetRMGProcessTable ""Mode@1#3,2#0@0,9"":", Global.TorreNia.TorreNia.GetRMGProcessTable(dtLog.Copy, "Mode@1#3,2#0@0,9", 60))
        Dim dtValues As New DataTable
        dtValues.Columns.Add("TagConfigId", GetType(Long))
        dtValues.Columns.Add("LogDateTime", GetType(DateTime))
        dtValues.Columns.Add("Value", GetType(String))
        dtValues.Columns.Add("Quality", GetType(String))
        dtValues.Rows.Add(1, #12/14/2026 10:00:00 AM#, "HIGH", "OPCGood")
        dtValues.Rows.Add(2, #12/14/2026 10:00:00 AM#, "72.5", "OPCGood")
        dtValues.Rows.Add(1, #12/14/2026 10:00:05 AM#, "NORMAL", "OPCGood")
        dtValues.Rows.Add(2, #12/14/2026 10:00:05 AM#, "70.1", "OPCGood")
        Dim dtControl As New DataTable
        dtControl.Columns.Add("UnitId", GetType(Long))
        dtControl.Columns.Add("TagPath", GetType(String))
        dtControl.Columns.Add("TagConfigId", GetType(Long))
        dtControl.Columns.Add("ReportId", GetType(Long))
        dtControl.Rows.Add(3, "TANK_A_LEVEL", 1, 8)
        dtControl.Rows.Add(3, "TT_2", 2, 8)
        Dim dtForm As New DataTable
        dtForm.Columns.Add("Sub_UnitId", GetType(String))
        dtForm.Columns.Add("ReportId", GetType(String))
        ' Both tags map to unit 3 of report 8 in the control table, and the form row selects that
        ' unit and report as text.
        dtForm.Rows.Add("3", "8")
        ' Tag 1 carries alarm text and tag 2 a number; "ALARM|2" follows the tests' "ALARM|5" form
        ' with tag 2 in place of 5.
        Print("GetAlarmEventTable ""ALARM|2"":", Global.TorreNia.TorreNia.GetAlarmEventTable(dtValues, "ALARM|2", dtControl, dtForm, Nothing))
    End Sub
End Module
