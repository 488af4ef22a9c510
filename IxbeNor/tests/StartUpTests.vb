Imports System.IO
Imports Microsoft.Win32.TaskScheduler
Imports Xunit

Public Class StartUpTests
    <Fact>
    Public Sub TheApplicationTypeChoosesTheModule()
        ' Each application type is paired with the window title it must show. Both 0 and 9 expect
        ' "Report Builder". The quotes match how xwininfo prints window names.
        For Each objCase In {New With {.Type = 0, .Title = """Report Builder"""}, New With {.Type = 3, .Title = """Restore DataBase"""},
                             New With {.Type = 7, .Title = """Actuate Control AC002 1080"""}, New With {.Type = 9, .Title = """Report Builder"""}}
            Dim objProgram As New ProgramRun(objCase.Type)
            objProgram.Start(String.Empty)
            ' WindowTitles waits 6 seconds, takes the window list, and then ends the program.
            Assert.Contains(objCase.Title, objProgram.WindowTitles(6))
        Next
        ' Type 2 opens no window. Started without arguments, it logs the missing SourceId and
        ' exits normally.
        Dim objCsv As New ProgramRun(2)
        Assert.True(objCsv.Run(String.Empty))
        Assert.Contains("CSV SCHEDULE UNABLE TO FIND SourceId as Parameter", objCsv.ScheduleLog)
    End Sub

    <Fact>
    Public Sub ADatabaseThatDoesNotOpenShowsItsErrorAndNoModule()
        ' The database folder does not exist, so only the "IxbeNor" window may appear and no
        ' module opens.
        Dim objProgram As New ProgramRun(0, "NoSuchFolder")
        objProgram.Start(String.Empty)
        Dim strTitles As String = objProgram.WindowTitles(6)
        Assert.DoesNotContain("""Report Builder""", strTitles)
        Assert.Contains("""IxbeNor""", strTitles)
    End Sub

    ''' <summary>
    ''' With a tag configured and no licence, the licence is "NL", and a schedule created more than
    ''' 7 days ago deletes its task and ends; with no tag it runs.
    ''' </summary>
    <Fact>
    Public Sub UnlicensedTagsEndSchedulesOlderThanAWeek()
        ' The check runs once with a tag configured and once without, each time in a fresh folder.
        For Each blnTag As Boolean In {True, False}
            Dim objProgram As New ProgramRun(1)
            ' CreateDate is 10 days ago, which is past the 7-day limit.
            objProgram.Config("INSERT INTO Reports_Schedule (ScheduleId, ScheduleName, ReportIds, ReportType, ScheduleType, ScheduleDateTime, LastScheduleExecDate, CreateDate, FolderPath) " &
                              "VALUES (1, 'Old', '', 'X', 'D', '2026-01-01 06:00:00', date('now'), date('now', '-10 days'), '" & objProgram.Folder & "')" &
                              If(blnTag, "; INSERT INTO Tag_Configuration (TagName) VALUES ('TT101')", ""))
            ' Start gives the program TASK_SCHEDULER_FOLDER set to TaskFolder. Here the same value
            ' is set in the test process before the task named after the schedule is registered.
            Environment.SetEnvironmentVariable("TASK_SCHEDULER_FOLDER", objProgram.TaskFolder)
            Using objService As New TaskService
                objService.RootFolder.RegisterTaskDefinition("Old", objService.NewTask())
            End Using
            Assert.True(objProgram.Run("1"))
            Assert.Equal(Not blnTag, objProgram.ScheduleLog.Contains("SCHEDULE LOG STARTED FOR Old"))
            ' With a tag, the schedule must stop before its log starts and must delete the "Old"
            ' task. Without a tag, it runs and the task stays.
            Assert.Equal(Not blnTag, New TaskService().GetTask("Old") IsNot Nothing)
        Next
    End Sub
End Class
