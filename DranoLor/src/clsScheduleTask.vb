' Two unrelated helpers share this file. clsScheduleTask creates, updates, reads and deletes
' Windows Task Scheduler tasks in the root folder, with one daily, weekly or monthly trigger that
' runs an executable with given arguments. Callers must set the public weekly and monthly fields
' before a "W" or "M" create or update. CopySection copies the table, cell, control, tag and graph
' rows of one report section to a new report id in the SQLite configuration database. It works
' parent before child, so each copied child row points at its parent's newly inserted id.
Imports DranoLor
Imports GarviVio

''' <summary>
''' Each public method builds its own TaskService and disposes it in Finally, but the trigger, task
''' and definition fields are class-level and keep their last values between calls on the same
''' instance.
''' </summary>
Public Class clsScheduleTask
    ''' <summary>
    ''' Written into every created task's registration info as its author.
    ''' </summary>
    Dim strAuthor As String = "Reporting Application"
    Dim objTaskService As Microsoft.Win32.TaskScheduler.TaskService
    Dim objAction
    Dim objTaskDefinition As Microsoft.Win32.TaskScheduler.TaskDefinition
    Dim objTask
    Dim objTrigger
    Dim objDailyTriggers As Microsoft.Win32.TaskScheduler.DailyTrigger
    Dim objWeeklyTrigger As Microsoft.Win32.TaskScheduler.WeeklyTrigger
    Dim objMonthlyTrigger As Microsoft.Win32.TaskScheduler.MonthlyTrigger
    ''' <summary>
    ''' Caller-set input read only by "W" create and update; it becomes the trigger's DaysOfWeek.
    ''' </summary>
    Public objDaysOfTheWeek As Microsoft.Win32.TaskScheduler.DaysOfTheWeek
    ''' <summary>
    ''' Caller-set input for "M" create and update; assigned to the monthly trigger's MonthsOfYear.
    ''' </summary>
    Public objMonthsOfTheYear As Microsoft.Win32.TaskScheduler.MonthsOfTheYear
    ''' <summary>
    ''' Day numbers for the monthly trigger. With blnLastDay True an empty array is passed on as a
    ''' fresh empty array. If this is Nothing at that point, the Length check throws and the method
    ''' returns the exception text.
    ''' </summary>
    Public objDaysOfMonth() As Int32
    ''' <summary>
    ''' Copied to RunOnLastDayOfMonth, so the last day of every selected month fires in addition to
    ''' any listed days.
    ''' </summary>
    Public blnLastDay As Boolean
    ''' <summary>
    ''' Create a task to be run on schedule
    ''' </summary>
    Public Function CreateTask(ByVal strTaskType As String,
                               ByVal strTaskName As String,
                               ByVal strDescription As String,
                               ByVal strArguments As String,
                               ByVal startDate As DateTime,
                               ByVal enabled As Boolean,
                               Optional intRepetitionInterval As Integer = 0) As String
        ' The result is "1" only after registration succeeds. An exception returns its message
        ' instead, so callers must compare against "1" rather than test for "0".
        CreateTask = "0"
        Try
            ' The numbered log writes mark how far the method got, so a failure's position can be
            ' read from the last number logged.
            WriteErrorLogFile("1")
            objTaskService = New Microsoft.Win32.TaskScheduler.TaskService()
            objTaskDefinition = objTaskService.NewTask()
            'Set information about the task
            objTaskDefinition.RegistrationInfo.Author = strAuthor
            objTaskDefinition.RegistrationInfo.Description = strDescription
            'Set up how the task will run under the credentials of a user
            objTaskDefinition.Principal.LogonType = Microsoft.Win32.TaskScheduler.TaskLogonType.S4U
            objTaskDefinition.Principal.RunLevel = Microsoft.Win32.TaskScheduler.TaskRunLevel.Highest
            'Set how task will behave in which conditions
            objTaskDefinition.Settings.MultipleInstances = Microsoft.Win32.TaskScheduler.TaskInstancesPolicy.StopExisting
            WriteErrorLogFile("2")
            ' Task types other than "D", "W" or "M" add no trigger, and the task is still
            ' registered, so it only runs when started by hand.
            If strTaskType = "D" Then
                'Create a trigger which has this task to run daily
                objDailyTriggers = New Microsoft.Win32.TaskScheduler.DailyTrigger(1)
                ' Unlike the weekly and monthly branches, the start boundary here goes through
                ' TranslateDateTime rather than using startDate directly.
                objDailyTriggers.StartBoundary = TranslateDateTime(startDate)
                'Set how many days of intervals
                objDailyTriggers.DaysInterval = 1
                objDailyTriggers.Enabled = enabled
                ' Repetition is set only for a positive interval. For example, 30 repeats the task
                ' every 30 minutes for one day after each daily start.
                If intRepetitionInterval > 0 Then
                    objDailyTriggers.Repetition.Interval = TimeSpan.FromMinutes(intRepetitionInterval)
                    objDailyTriggers.Repetition.Duration = TimeSpan.FromDays(1)
                End If
                'Add the trigger into task definition
                objTaskDefinition.Triggers.Add(objDailyTriggers)
            ElseIf strTaskType = "W" Then
                'Create a trigger which has this task to run weekly
                objWeeklyTrigger = New Microsoft.Win32.TaskScheduler.WeeklyTrigger(Microsoft.Win32.TaskScheduler.DaysOfTheWeek.Sunday, 1)
                objWeeklyTrigger.StartBoundary = startDate
                'Set the days of the week
                objWeeklyTrigger.DaysOfWeek = objDaysOfTheWeek
                objWeeklyTrigger.Enabled = enabled
                'Add the trigger into task definition
                objTaskDefinition.Triggers.Add(objWeeklyTrigger)
            ElseIf strTaskType = "M" Then
                'Create a trigger which has this task to run monthly
                objMonthlyTrigger = New Microsoft.Win32.TaskScheduler.MonthlyTrigger(1, Microsoft.Win32.TaskScheduler.MonthsOfTheYear.AllMonths)
                objMonthlyTrigger.StartBoundary = startDate
                'Set the days of the month
                objMonthlyTrigger.RunOnLastDayOfMonth = blnLastDay
                If blnLastDay Then
                    If objDaysOfMonth.Length = 0 Then
                        objMonthlyTrigger.DaysOfMonth = New Int32(-1) {}
                    Else
                        objMonthlyTrigger.DaysOfMonth = objDaysOfMonth
                    End If
                Else
                    objMonthlyTrigger.DaysOfMonth = objDaysOfMonth
                End If
                objMonthlyTrigger.MonthsOfYear = objMonthsOfTheYear
                objMonthlyTrigger.Enabled = enabled
                'Add the trigger into task definition
                objTaskDefinition.Triggers.Add(objMonthlyTrigger)
            End If

            WriteErrorLogFile("3")
            ' The task runs the program by default. strSchedularFilePath replaces it only when
            ' it is non-empty and the file exists.
            objAction = New Microsoft.Win32.TaskScheduler.ExecAction(Reflection.Assembly.GetEntryAssembly.Location)
            If strSchedularFilePath <> String.Empty Then
                If System.IO.File.Exists(strSchedularFilePath) Then
                    objAction = New Microsoft.Win32.TaskScheduler.ExecAction(strSchedularFilePath)
                End If
            End If

            WriteErrorLogFile("4")
            'Set the execution task and arguments
            objAction.Arguments = strArguments
            ' Arguments must be set before the action is added, because the same object is what
            ' gets registered.
            objTaskDefinition.Actions.Add(objAction)

            WriteErrorLogFile("5")
            'Register the task in the root folder
            objTaskService.RootFolder.RegisterTaskDefinition(strTaskName, objTaskDefinition)
            WriteErrorLogFile("6")
            CreateTask = "1"
        Catch ex As Exception
            CreateTask = ex.Message
        Finally
            ' Only the objects this method may have filled are disposed. The monthly trigger field
            ' is left as is.
            If objTaskDefinition IsNot Nothing Then objTaskDefinition.Dispose()
            If objWeeklyTrigger IsNot Nothing Then objWeeklyTrigger.Dispose()
            If objDailyTriggers IsNot Nothing Then objDailyTriggers.Dispose()
            If objTaskService IsNot Nothing Then objTaskService.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Update schedule task
    ''' </summary>
    Public Function UpdateTask(ByVal strTaskType As String,
                               ByVal strTaskName As String,
                               ByVal strDescription As String,
                               ByVal strArguments As String,
                               ByVal startDate As DateTime,
                               ByVal enabled As Boolean,
                               Optional intRepetitionInterval As Integer = 0) As String
        ' Uses the same "0", "1" or exception-text convention as CreateTask. A missing task also
        ' yields "1", because nothing is registered and no error is raised.
        UpdateTask = "0"
        Try
            objTaskService = New Microsoft.Win32.TaskScheduler.TaskService()
            ' GetTask looks the name up by its path in the service. DeleteTask and the public
            ' GetTask instead search the root folder without regard to case.
            objTask = objTaskService.GetTask(strTaskName)
            If objTask IsNot Nothing Then
                objTaskDefinition = objTask.Definition
                ' Only triggers whose type matches strTaskType are changed. Triggers of other
                ' types stay in the definition untouched, and each matching trigger of the chosen
                ' type gets the same values.
                For Each Trigger As Microsoft.Win32.TaskScheduler.Trigger In objTask.Definition.Triggers
                    If strTaskType = "D" Then
                        If Trigger.TriggerType = Microsoft.Win32.TaskScheduler.TaskTriggerType.Daily Then
                            objDailyTriggers = CType(Trigger, Microsoft.Win32.TaskScheduler.DailyTrigger)
                            objDailyTriggers.StartBoundary = startDate
                            objDailyTriggers.Enabled = enabled
                            ' Only the repetition interval is changed. The repetition duration
                            ' keeps whatever the stored trigger already had, and a zero interval
                            ' leaves the existing repetition alone.
                            If intRepetitionInterval > 0 Then objDailyTriggers.Repetition.Interval = TimeSpan.FromMinutes(intRepetitionInterval)
                            objDailyTriggers.DaysInterval = 1
                        End If
                    ElseIf strTaskType = "W" Then
                        If Trigger.TriggerType = Microsoft.Win32.TaskScheduler.TaskTriggerType.Weekly Then
                            objWeeklyTrigger = CType(Trigger, Microsoft.Win32.TaskScheduler.WeeklyTrigger)
                            objWeeklyTrigger.StartBoundary = startDate
                            objWeeklyTrigger.DaysOfWeek = objDaysOfTheWeek
                            objWeeklyTrigger.Enabled = enabled
                        End If
                    ElseIf strTaskType = "M" Then
                        If Trigger.TriggerType = Microsoft.Win32.TaskScheduler.TaskTriggerType.Monthly Then
                            objMonthlyTrigger = CType(Trigger, Microsoft.Win32.TaskScheduler.MonthlyTrigger)
                            objMonthlyTrigger.StartBoundary = startDate
                            If blnLastDay Then
                                If objDaysOfMonth.Length = 0 Then
                                    objMonthlyTrigger.DaysOfMonth = New Int32(-1) {}
                                Else
                                    objMonthlyTrigger.DaysOfMonth = objDaysOfMonth
                                End If
                            Else
                                objMonthlyTrigger.DaysOfMonth = objDaysOfMonth
                            End If
                            objMonthlyTrigger.RunOnLastDayOfMonth = blnLastDay
                            objMonthlyTrigger.MonthsOfYear = objMonthsOfTheYear
                            objMonthlyTrigger.Enabled = enabled
                        End If
                    End If

                Next

                ' The edited definition is written back under the same name, so the changes take
                ' effect only through this re-registration.
                objTaskService.RootFolder.RegisterTaskDefinition(strTaskName, objTaskDefinition)
            End If
            UpdateTask = "1"
        Catch ex As Exception
            UpdateTask = ex.Message
        Finally
            If objTaskDefinition IsNot Nothing Then objTaskDefinition.Dispose()
            If objWeeklyTrigger IsNot Nothing Then objWeeklyTrigger.Dispose()
            If objDailyTriggers IsNot Nothing Then objDailyTriggers.Dispose()
            If objTaskService IsNot Nothing Then objTaskService.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Get task schedule of the report
    ''' </summary>
    Public Function GetTaskSchedule(ByVal strTaskName As String) As String
        ' Returns an empty string when the task is missing, has no triggers, or any exception
        ' occurs, because the Catch is empty.
        GetTaskSchedule = String.Empty
        Try
            objTaskService = New Microsoft.Win32.TaskScheduler.TaskService()
            objTask = objTaskService.GetTask(strTaskName)
            If objTask IsNot Nothing Then
                ' The loop only checks that at least one trigger exists. The value returned is the
                ' task's NextRunTime converted to a string, not anything read from the trigger.
                For Each Trigger As Microsoft.Win32.TaskScheduler.Trigger In objTask.Definition.Triggers
                    GetTaskSchedule = objTask.NextRunTime
                    Exit For
                Next
            End If
        Catch ex As Exception

        Finally
            If objTaskService IsNot Nothing Then objTaskService.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Delete a task
    ''' </summary>
    Public Function DeleteTask(ByVal strTaskName As String) As String
        ' Returns "1" both when a task was deleted and when no task matched the name. Only an
        ' exception returns its message.
        DeleteTask = "0"
        Try
            objTaskService = New Microsoft.Win32.TaskScheduler.TaskService()
            ' The match ignores case because both names are lowered. The delete call then uses
            ' strTaskName exactly as the caller passed it.
            objTask = objTaskService.RootFolder.GetTasks(Nothing).Where(Function(a) a.Name.ToLower = strTaskName.ToLower).FirstOrDefault
            If objTask IsNot Nothing Then objTaskService.RootFolder.DeleteTask(strTaskName)
            DeleteTask = "1"
        Catch ex As Exception
            DeleteTask = ex.Message
        Finally
            If objTaskService IsNot Nothing Then objTaskService.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Get Task information
    ''' </summary>
    Public Function GetTask(ByVal strTaskName As String) As Microsoft.Win32.TaskScheduler.Task
        Try
            objTaskService = New Microsoft.Win32.TaskScheduler.TaskService()
            ' The first root-folder task whose name matches without regard to case is returned, or
            ' Nothing if none matches or any exception is thrown.
            objTask = objTaskService.RootFolder.GetTasks(Nothing).Where(Function(a) a.Name.ToLower = strTaskName.ToLower).FirstOrDefault
            Return objTask
        Catch ex As Exception
            Return Nothing
        Finally
            If objTaskService IsNot Nothing Then objTaskService.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Get the next time the schedule task will run
    ''' </summary>
    Public Function GetNextScheduleTaskDate(ByVal strTaskName As String) As String
        Try
            ' Goes through GetTask, so the lookup ignores case. A failed lookup falls through to
            ' the fallback text.
            objTask = GetTask(strTaskName)
            If objTask IsNot Nothing Then
                ' Only the first trigger is looked at. A weekly trigger placed after another
                ' trigger type is not found.
                objTrigger = CType(objTask, Microsoft.Win32.TaskScheduler.Task).Definition.Triggers.FirstOrDefault
                'Check if the report is up for running on weekly basis
                If objTrigger IsNot Nothing Then
                    If objTrigger.TriggerType = Microsoft.Win32.TaskScheduler.TaskTriggerType.Weekly Then
                        If objTrigger.Enabled Then
                            ' The format gives year, abbreviated month followed by a period,
                            ' two-digit day, full day name, then "at" and 24-hour time.
                            Return CDate(objTask.NextRunTime).ToString("yyyy MMM. dd dddd 'at ' HH:mm")
                        End If
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

        ' Reached for a missing task, no triggers, a non-weekly or disabled first trigger, or any
        ' exception.
        Return "no scheduled date!"
    End Function
End Class

Public Class CopySection
    ''' <summary>
    ''' strQuery is shared by CopyReportSections and GetInsertQuery. GetInsertQuery overwrites it,
    ''' so it must be called before strQuery is rebuilt, as the copy loop does.
    ''' </summary>
    Dim strQuery, strValueQuery As String
    ''' <summary>
    ''' The INSERT column lists are built on first use and cached for the life of the instance, one
    ''' per table.
    ''' </summary>
    Dim strReportTables_InsertQuery As String
    Dim strReportTables_Cell_InsertQuery As String
    Dim strReportTables_Controls_InsertQuery As String
    Dim strReportTables_Controls_Tags_InsertQuery As String
    Dim strReportTables_Controls_Graph_InsertQuery As String

    Dim intTableId, intCellId, intControlId, intControlTagId, intControlGraphId As Integer

    Dim dtReport_Tables, dtReport_Cell, dtReport_Control, dtReport_Control_Tags, dtReport_ControlGraph, MyDataTable As DataTable
    ''' <summary>
    ''' Copies a five-level hierarchy with nested loops: tables, cells, controls, tags, graphs. Each
    ''' level reads the children of the old row by the old id and old report id, and inserts them
    ''' under the new parent id returned by the insert. Children are copied only when that returned
    ''' id is greater than zero. It returns True when every level finishes and False on the first
    ''' exception. Rows already inserted before the exception are not removed here.
    ''' </summary>
    Public Function CopyReportSections(ByVal lngOldReportId As Long,
                                       ByVal lngNewReportId As Long,
                                       ByVal strReportSection As String) As Boolean

        Try
            ' Single quotes in the section name are doubled, so a value such as O'Brien stays
            ' inside the SQL string literal.
            strQuery = "SELECT * FROM Reports_Tables WHERE ReportSection='" & Replace(strReportSection, "'", "''") & "' AND ReportId=" & lngOldReportId & ""
            dtReport_Tables = GetSQLiteDataTable(strQuery, strConfigDBName, True, Nothing)
            For i = 0 To dtReport_Tables.Rows.Count - 1
                If strReportTables_InsertQuery Is Nothing Then strReportTables_InsertQuery = GetInsertQuery("Reports_Tables")
                ' The cached column list and the value clause are joined by a newline into one
                ' INSERT statement. Top-level tables get no parent id, so any TableId column in
                ' them receives 0 from GetValueClause.
                strQuery = strReportTables_InsertQuery & Environment.NewLine & GetValueClause(strReportTables_InsertQuery, dtReport_Tables.Rows(i), lngNewReportId)
                intTableId = InsertSQLLiteRecordQuery(strQuery, strConfigDBName, True)
                If intTableId > 0 Then
                    ' The child select uses the old TableId from the source row. The new
                    ' intTableId is used only for the inserted children's parent column.
                    strQuery = "SELECT * FROM Reports_Tables_Cells WHERE TableId='" & dtReport_Tables.Rows(i)("TableId") & "' AND ReportId=" & lngOldReportId & ""
                    dtReport_Cell = GetSQLiteDataTable(strQuery, strConfigDBName, True, Nothing)
                    For a = 0 To dtReport_Cell.Rows.Count - 1
                        If strReportTables_Cell_InsertQuery Is Nothing Then strReportTables_Cell_InsertQuery = GetInsertQuery("Reports_Tables_Cells")
                        strQuery = strReportTables_Cell_InsertQuery & Environment.NewLine & GetValueClause(strReportTables_Cell_InsertQuery, dtReport_Cell.Rows(a), lngNewReportId, intTableId)
                        intCellId = InsertSQLLiteRecordQuery(strQuery, strConfigDBName, True)
                        If intCellId > 0 Then
                            strQuery = "SELECT * FROM Reports_Tables_Cells_Controls WHERE CellId='" & dtReport_Cell.Rows(a)("CellId") & "' AND ReportId=" & lngOldReportId & ""
                            dtReport_Control = GetSQLiteDataTable(strQuery, strConfigDBName, True, Nothing)
                            For b = 0 To dtReport_Control.Rows.Count - 1
                                If strReportTables_Controls_InsertQuery Is Nothing Then strReportTables_Controls_InsertQuery = GetInsertQuery("Reports_Tables_Cells_Controls")
                                strQuery = strReportTables_Controls_InsertQuery & Environment.NewLine & GetValueClause(strReportTables_Controls_InsertQuery, dtReport_Control.Rows(b), lngNewReportId, intCellId)
                                intControlId = InsertSQLLiteRecordQuery(strQuery, strConfigDBName, True)
                                If intControlId > 0 Then
                                    strQuery = "SELECT * FROM Reports_Tables_Cells_Controls_Tags WHERE ControlId='" & dtReport_Control.Rows(b)("ControlId") & "' AND ReportId=" & lngOldReportId & ""
                                    dtReport_Control_Tags = GetSQLiteDataTable(strQuery, strConfigDBName, True, Nothing)
                                    For c = 0 To dtReport_Control_Tags.Rows.Count - 1
                                        If strReportTables_Controls_Tags_InsertQuery Is Nothing Then strReportTables_Controls_Tags_InsertQuery = GetInsertQuery("Reports_Tables_Cells_Controls_Tags")
                                        strQuery = strReportTables_Controls_Tags_InsertQuery & Environment.NewLine & GetValueClause(strReportTables_Controls_Tags_InsertQuery, dtReport_Control_Tags.Rows(c), lngNewReportId, intControlId)
                                        intControlTagId = InsertSQLLiteRecordQuery(strQuery, strConfigDBName, True)
                                        If intControlTagId > 0 Then
                                            strQuery = "SELECT * FROM Reports_Tables_Cells_Controls_Tags_Graph WHERE ControlTagId='" & dtReport_Control_Tags.Rows(c)("ControlTagId") & "' AND ReportId=" & lngOldReportId & ""
                                            dtReport_ControlGraph = GetSQLiteDataTable(strQuery, strConfigDBName, True, Nothing)
                                            For d = 0 To dtReport_ControlGraph.Rows.Count - 1
                                                If strReportTables_Controls_Graph_InsertQuery Is Nothing Then strReportTables_Controls_Graph_InsertQuery = GetInsertQuery("Reports_Tables_Cells_Controls_Tags_Graph")
                                                strQuery = strReportTables_Controls_Graph_InsertQuery & Environment.NewLine & GetValueClause(strReportTables_Controls_Graph_InsertQuery, dtReport_ControlGraph.Rows(d), lngNewReportId, intControlTagId)
                                                ' Graph rows are the last level, so their new ids
                                                ' are stored but not used for any further copying.
                                                intControlGraphId = InsertSQLLiteRecordQuery(strQuery, strConfigDBName, True)
                                            Next

                                        End If
                                    Next
                                End If
                            Next
                        End If
                    Next
                End If
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Private Function GetInsertQuery(ByVal TableName As String) As String
        strQuery = "PRAGMA table_info(" & TableName & ");"
        MyDataTable = GetSQLiteDataTable(strQuery, strConfigDBName, True, Nothing)
        If MyDataTable.Rows.Count > 0 Then
            strQuery = "INSERT INTO " & TableName & " ("
            For i = 1 To MyDataTable.Rows.Count - 1
                strQuery &= MyDataTable.Rows(i).Item("name").ToString & ","
            Next
            ' Removes the trailing comma left by the loop. Example: columns a,b,c give "INSERT
            ' INTO T (b,c)".
            strQuery = strQuery.TrimEnd(",")
            strQuery &= ")"
        End If
        If MyDataTable IsNot Nothing Then MyDataTable.Dispose()
        Return strQuery
    End Function
    ''' <summary>
    ''' Turns a cached INSERT column list and a source row into a VALUES clause, in the same column
    ''' order. Example: "INSERT INTO T (ReportId,TableId,Caption)" with new report 7, parent 12 and
    ''' caption "Q1" gives "VALUES (7,12,'Q1')".
    ''' </summary>
    Private Function GetValueClause(ByVal strColumns As String,
                                    ByVal drValueRow As DataRow,
                                    ByVal lngNewReportId As Long,
                                    Optional ByVal lngParentFieldId As Long = 0) As String

        ' Dropping the closing parenthesis and splitting on "(" leaves the column names in element
        ' 1. For example, "INSERT INTO T (a,b)" splits into "INSERT INTO T " and "a,b".
        strColumns = strColumns.TrimEnd(")")
        Dim strSplitTexts() As String = strColumns.Split("(")
        strSplitTexts = strSplitTexts(1).Split(",")
        If strSplitTexts.Length > 0 Then
            strValueQuery = "VALUES ("
            For e = 0 To strSplitTexts.Length - 1
                ' The test is by substring, and ReportId is checked first. Any column whose name
                ' contains "ReportId" gets the new report id, and a parent key column (TableId,
                ' CellId, ControlId, ControlTagId) the new id of the copied parent.
                If strSplitTexts(e).Contains("ReportId") Then
                    strValueQuery &= lngNewReportId & ","
                ElseIf strSplitTexts(e).Contains("TableId") Or strSplitTexts(e).Contains("CellId") Or strSplitTexts(e).Contains("ControlId") Or strSplitTexts(e).Contains("ControlTagId") Then
                    strValueQuery &= lngParentFieldId & ","
                Else
                    ' Every other column is copied as a quoted string with quotes doubled. A
                    ' DBNull becomes an empty string through ToString, so nulls are copied as ''.
                    strValueQuery &= "'" & Replace(drValueRow(strSplitTexts(e)).ToString, "'", "''") & "',"
                End If
            Next
            strValueQuery = strValueQuery.TrimEnd(",")
            strValueQuery &= ")"
        End If
        Return strValueQuery
    End Function
End Class
