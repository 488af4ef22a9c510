Imports System.IO
Imports DranoLor
Imports GarviVio
Imports Microsoft.Win32.TaskScheduler
Imports Xunit

''' <summary>
''' Each instance gets its own task folder. The assertions expect every created task's XML file to
''' be written there under the task's name.
''' </summary>
Public Class ScheduleTaskTests
    ''' <summary>
    ''' The "N" format gives 32 hex digits without hyphens, so each test instance's folder name is
    ''' unique and tests never see each other's task files.
    ''' </summary>
    Private ReadOnly strFolder As String = Path.Combine(Path.GetTempPath(), "tasks-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly objTasks As New clsScheduleTask

    Public Sub New()
        Environment.SetEnvironmentVariable("TASK_SCHEDULER_FOLDER", strFolder)
        ' Cleared so that a task's action runs the entry assembly unless a test sets a scheduler
        ' file path, as the program-or-file test does.
        strSchedularFilePath = String.Empty
    End Sub

    ''' <summary>
    ''' The first time after now, from dtStart on, on a day that dayMatches, at dtStart's time.
    ''' </summary>
    Private Shared Function NextRun(ByVal dtStart As Date, ByVal dayMatches As Func(Of Date, Boolean)) As Date
        ' Walks forward one day at a time from today and stops at the first matching day whose
        ' start time is still ahead. For a 07:30 start checked on a Monday at 09:00, Monday is
        ' already past, so the result is Thursday at 07:30.
        Dim dtDay As Date = Today
        While Not (dayMatches(dtDay) AndAlso dtDay + dtStart.TimeOfDay > Now)
            dtDay = dtDay.AddDays(1)
        End While
        Return dtDay + dtStart.TimeOfDay
    End Function

    <Fact>
    Public Sub AWeeklyTaskRunsNextOnItsDaysAtTheStartTimeUntilDeleted()
        ' Starting ten days in the past means the first trigger has already passed, so the
        ' expected run comes from the weekday rule and not from the start date.
        Dim dtStart As Date = Today.AddDays(-10).AddHours(7).AddMinutes(30)
        objTasks.objDaysOfTheWeek = DaysOfTheWeek.Monday Or DaysOfTheWeek.Thursday
        ' "1" is the success text that CreateTask, UpdateTask and DeleteTask return. The fourth
        ' argument becomes the action's arguments.
        Assert.Equal("1", objTasks.CreateTask("W", "Weekly", "Weekly report", "5", dtStart, True))
        Assert.True(File.Exists(Path.Combine(strFolder, "Weekly.xml")))
        Dim dtNext As Date = NextRun(dtStart, Function(d) d.DayOfWeek = DayOfWeek.Monday OrElse d.DayOfWeek = DayOfWeek.Thursday)
        ' The next run is returned as text: year, abbreviated month with a period, day, weekday
        ' name, then "at" and the 24-hour time.
        Assert.Equal(dtNext.ToString("yyyy MMM. dd dddd 'at ' HH:mm"), objTasks.GetNextScheduleTaskDate("Weekly"))
        ' Looking the task up as "WEEKLY" still finds "Weekly", so task names are matched without
        ' regard to case.
        Assert.Equal("5", objTasks.GetTask("WEEKLY").Definition.Actions(0).Arguments)
        objTasks.objDaysOfTheWeek = DaysOfTheWeek.Saturday
        ' The update takes the new day flags from objDaysOfTheWeek, so the next run moves to the
        ' next Saturday.
        Assert.Equal("1", objTasks.UpdateTask("W", "Weekly", "Weekly report", "5", dtStart, True))
        Assert.Equal(NextRun(dtStart, Function(d) d.DayOfWeek = DayOfWeek.Saturday), CDate(objTasks.GetTaskSchedule("Weekly")))
        ' Deleting in lower case removes the task and its XML file, and GetTask afterwards returns
        ' Nothing.
        Assert.Equal("1", objTasks.DeleteTask("weekly"))
        Assert.False(File.Exists(Path.Combine(strFolder, "Weekly.xml")))
        Assert.Null(objTasks.GetTask("Weekly"))
    End Sub

    <Fact>
    Public Sub AMonthlyLastDayTaskRunsOnTheMonthsLastDay()
        Dim dtStart As Date = Today.AddMonths(-2).AddHours(23)
        ' An empty day list together with blnLastDay selects the month's last day, at 23:00 in
        ' every month.
        objTasks.objDaysOfMonth = New Integer() {}
        objTasks.blnLastDay = True
        objTasks.objMonthsOfTheYear = MonthsOfTheYear.AllMonths
        Assert.Equal("1", objTasks.CreateTask("M", "Monthly", "Monthly report", "6", dtStart, True))
        Assert.Equal(NextRun(dtStart, Function(d) d.Day = Date.DaysInMonth(d.Year, d.Month)), CDate(objTasks.GetTaskSchedule("Monthly")))
        ' For this last-day trigger, GetTaskSchedule gives a date but GetNextScheduleTaskDate
        ' gives the no-date text; the test fixes both results.
        Assert.Equal("no scheduled date!", objTasks.GetNextScheduleTaskDate("Monthly"))
        objTasks.objDaysOfMonth = {1, 15}
        objTasks.blnLastDay = False
        objTasks.objMonthsOfTheYear = MonthsOfTheYear.January
        Assert.Equal("1", objTasks.UpdateTask("M", "Monthly", "Monthly report", "6", dtStart, True))
        ' After the update only 1 and 15 January match, so NextRun may walk up to a year ahead.
        Assert.Equal(NextRun(dtStart, Function(d) d.Month = 1 AndAlso (d.Day = 1 OrElse d.Day = 15)), CDate(objTasks.GetTaskSchedule("Monthly")))
    End Sub

    <Fact>
    Public Sub ADailyTaskRepeatsAtItsIntervalAndADisabledOneNeverRuns()
        ' The seventh argument is the repeat interval in minutes. The start is yesterday at
        ' midnight.
        Assert.Equal("1", objTasks.CreateTask("D", "Repeat", "Every 15 minutes", "7", Today.AddDays(-1), True, 15))
        Dim dtNext As Date = CDate(objTasks.GetTaskSchedule("Repeat"))
        Assert.InRange(dtNext, Now, Now.AddMinutes(15))
        ' Repeats count from a midnight start, so every run falls on minute 0, 15, 30 or 45.
        Assert.Equal(0, dtNext.Minute Mod 15)
        Assert.Equal("1", objTasks.CreateTask("D", "Daily", "Daily at 06:00", "8", Today.AddDays(-1).AddHours(6), True))
        ' A daily 06:00 task runs next today at 06:00 if that is still ahead, otherwise tomorrow
        ' at 06:00.
        Assert.Equal(NextRun(Today.AddHours(6), Function(d) True), CDate(objTasks.GetTaskSchedule("Daily")))
        Assert.Equal("1", objTasks.CreateTask("D", "Off", "Disabled", "9", Today.AddDays(-1), False))
        ' A task created with enabled False reports Date.MinValue as its next run.
        Assert.Equal(Date.MinValue, CDate(objTasks.GetTaskSchedule("Off")))
    End Sub

    <Fact>
    Public Sub TheTaskRunsTheSchedulerFileWhenItExistsElseTheProgram()
        objTasks.CreateTask("D", "Program", "", "1", Now, True)
        ' With no scheduler file set, the action's path is the running program's entry assembly.
        Assert.Equal(Reflection.Assembly.GetEntryAssembly.Location, objTasks.GetTask("Program").Definition.Actions(0).Path)
        strSchedularFilePath = Path.GetTempFileName()
        objTasks.CreateTask("D", "File", "", "1", Now, True)
        ' Once strSchedularFilePath names an existing file, new tasks run that file instead.
        Assert.Equal(strSchedularFilePath, objTasks.GetTask("File").Definition.Actions(0).Path)
    End Sub

    <Fact>
    Public Sub MissingTasksAreAlreadyDeletedAndHaveNoSchedule()
        ' Deleting or updating a task that does not exist still returns "1". The update creates no
        ' task and no file, and the schedule text is empty.
        Assert.Equal("1", objTasks.DeleteTask("Missing"))
        Assert.Equal("1", objTasks.UpdateTask("D", "Missing", "", "1", Now, True))
        Assert.Equal(String.Empty, objTasks.GetTaskSchedule("Missing"))
        Assert.Equal("no scheduled date!", objTasks.GetNextScheduleTaskDate("Missing"))
        Assert.False(File.Exists(Path.Combine(strFolder, "Missing.xml")))
    End Sub
End Class
