Imports System.IO
Imports GarviVio
Imports Xunit

''' <summary>
''' A copy of the program in a new folder with its own settings and a configuration database made
''' from the schema, started the way the task scheduler starts it.
''' </summary>
Public Class ProgramRun
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "ixbenor-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly TaskFolder As String
    Private objProcess As Process

    Public Sub New(ByVal intApplicationType As Integer, Optional ByVal strDBPath As String = "Database")
        Directory.CreateDirectory(Folder)
        For Each strFile As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            If Not Path.GetFileName(strFile).StartsWith("IxbeNor.Tests") Then File.Copy(strFile, Path.Combine(Folder, Path.GetFileName(strFile)))
        Next
        File.WriteAllText(Path.Combine(Folder, "IxbeNor.exe.config"),
            "<configuration><appSettings><add key=""intApplicationType"" value=""" & intApplicationType & """ /><add key=""strDBPath"" value=""" & strDBPath & """ />" &
            "<add key=""strConfigDBName"" value=""Config.db"" /><add key=""strSchedularFilePath"" value="""" /><add key=""HistorianArchiveFolder"" value=""" & Folder & """ /></appSettings></configuration>")
        TaskFolder = Path.Combine(Folder, "Tasks")
        Directory.CreateDirectory(Path.Combine(Folder, "Database"))
        modDeclaration.strDBPath = Path.Combine(Folder, "Database") & Path.DirectorySeparatorChar
        strConfigDBName = "Config.db"
        UpdateSQLLiteTabelQuery(File.ReadAllText(Path.Combine(Folder, "ConfigDatabase.sql")), strConfigDBName, False)
    End Sub

    ''' <summary>
    ''' Runs statements on the program's configuration database.
    ''' </summary>
    Public Sub Config(ByVal strStatements As String)
        modDeclaration.strDBPath = Path.Combine(Folder, "Database") & Path.DirectorySeparatorChar
        Assert.Equal(1, UpdateSQLLiteTabelQuery(strStatements, "Config.db", False))
    End Sub

    Public Function ConfigValue(ByVal strQuery As String) As String
        modDeclaration.strDBPath = Path.Combine(Folder, "Database") & Path.DirectorySeparatorChar
        Return GetSQLiteDataString(strQuery, "Config.db")
    End Function

    Public Sub Start(ByVal strArguments As String)
        Dim objStart As New ProcessStartInfo("mono", "IxbeNor.exe " & strArguments) With {.WorkingDirectory = Folder, .UseShellExecute = False}
        objStart.EnvironmentVariables("MONO_IOMAP") = "all"
        objStart.EnvironmentVariables("TASK_SCHEDULER_FOLDER") = TaskFolder
        objProcess = Process.Start(objStart)
    End Sub

    ''' <summary>
    ''' Starts the program and waits until it ends; False when it still runs after the time, or
    ''' ends with an unhandled exception.
    ''' </summary>
    Public Function Run(ByVal strArguments As String, Optional ByVal intSeconds As Integer = 120) As Boolean
        Start(strArguments)
        Dim blnEnded As Boolean = objProcess.WaitForExit(intSeconds * 1000)
        If Not blnEnded Then objProcess.Kill()
        Return blnEnded AndAlso objProcess.ExitCode = 0
    End Function

    ''' <summary>
    ''' The titles of the windows on the display after the given seconds; the program is then ended.
    ''' </summary>
    Public Function WindowTitles(ByVal intSeconds As Integer) As String
        Threading.Thread.Sleep(intSeconds * 1000)
        Dim blnRunning As Boolean = Not objProcess.HasExited
        Using objList As Process = Process.Start(New ProcessStartInfo("xwininfo", "-root -tree") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim strTitles As String = objList.StandardOutput.ReadToEnd
            If blnRunning Then objProcess.Kill()
            objProcess.WaitForExit()
            Return strTitles
        End Using
    End Function

    Public ReadOnly Property ScheduleLog As String
        Get
            Dim strFile As String = Path.Combine(Folder, "Log", "Schedule.txt")
            Return If(File.Exists(strFile), File.ReadAllText(strFile), String.Empty)
        End Get
    End Property
End Class
