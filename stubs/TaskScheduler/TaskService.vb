' Stand-in for the Windows Task Scheduler service behind Microsoft.Win32.TaskScheduler: the members the program calls, with each registered task kept as an XML file in a folder.
Imports System.IO
Imports System.Text.RegularExpressions

Namespace Microsoft.Win32.TaskScheduler
    <Flags> Public Enum DaysOfTheWeek As Short
        Sunday = 1
        Monday = 2
        Tuesday = 4
        Wednesday = 8
        Thursday = 16
        Friday = 32
        Saturday = 64
        AllDays = 127
    End Enum

    <Flags> Public Enum MonthsOfTheYear As Short
        January = 1
        February = 2
        March = 4
        April = 8
        May = 16
        June = 32
        July = 64
        August = 128
        September = 256
        October = 512
        November = 1024
        December = 2048
        AllMonths = 4095
    End Enum

    Public Enum TaskTriggerType
        Daily = 2
        Weekly = 3
        Monthly = 4
    End Enum

    Public Enum TaskLogonType
        None = 0
        S4U = 2
        InteractiveToken = 3
    End Enum

    Public Enum TaskRunLevel
        LUA = 0
        Highest = 1
    End Enum

    Public Enum TaskInstancesPolicy
        Parallel = 0
        Queue = 1
        IgnoreNew = 2
        StopExisting = 3
    End Enum

    Public Class RepetitionPattern
        Public Property Interval As TimeSpan
        Public Property Duration As TimeSpan
    End Class

    Public MustInherit Class Trigger
        Implements IDisposable
        Public Property StartBoundary As DateTime
        Public Property Enabled As Boolean = True
        Public Property Repetition As New RepetitionPattern
        Public MustOverride ReadOnly Property TriggerType As TaskTriggerType

        ''' <summary>
        ''' True when the trigger fires on dtDay (its time of day aside).
        ''' </summary>
        Protected MustOverride Function FiresOn(ByVal dtDay As Date) As Boolean

        ''' <summary>
        ''' The first time after dtAfter at which the trigger fires, or Nothing in the next ten
        ''' years.
        ''' </summary>
        Friend Function NextRun(ByVal dtAfter As DateTime) As DateTime?
            If Not Enabled Then Return Nothing
            Dim dtDay As Date = If(StartBoundary > dtAfter, StartBoundary, dtAfter).Date.AddDays(-1)
            For intDay As Integer = 0 To 3660
                If dtDay >= StartBoundary.Date AndAlso FiresOn(dtDay) Then
                    Dim dtRun As DateTime = dtDay + StartBoundary.TimeOfDay
                    Dim dtEnd As DateTime = dtRun + Repetition.Duration
                    Do
                        If dtRun > dtAfter AndAlso dtRun >= StartBoundary Then Return dtRun
                        If Repetition.Interval <= TimeSpan.Zero Then Exit Do
                        dtRun += Repetition.Interval
                    Loop While dtRun < dtEnd
                End If
                dtDay = dtDay.AddDays(1)
            Next
            Return Nothing
        End Function

        Friend Overridable Function ToXml() As XElement
            Return New XElement(TriggerType.ToString, New XAttribute("StartBoundary", StartBoundary.ToString("o")), New XAttribute("Enabled", Enabled),
                                New XAttribute("RepetitionInterval", Repetition.Interval.ToString), New XAttribute("RepetitionDuration", Repetition.Duration.ToString))
        End Function

        Friend Shared Function FromXml(ByVal objElement As XElement) As Trigger
            Dim objTrigger As Trigger
            Select Case objElement.Name.LocalName
                Case "Daily"
                    objTrigger = New DailyTrigger(CShort(objElement.@DaysInterval))
                Case "Weekly"
                    objTrigger = New WeeklyTrigger(CType(CShort(objElement.@DaysOfWeek), DaysOfTheWeek), CShort(objElement.@WeeksInterval))
                Case Else
                    Dim objMonthly As New MonthlyTrigger(1, CType(CShort(objElement.@MonthsOfYear), MonthsOfTheYear))
                    objMonthly.DaysOfMonth = objElement.@DaysOfMonth.Split({","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(d) CInt(d)).ToArray
                    objMonthly.RunOnLastDayOfMonth = CBool(objElement.@RunOnLastDayOfMonth)
                    objTrigger = objMonthly
            End Select
            objTrigger.StartBoundary = DateTime.Parse(objElement.@StartBoundary, Nothing, Globalization.DateTimeStyles.RoundtripKind)
            objTrigger.Enabled = CBool(objElement.@Enabled)
            objTrigger.Repetition.Interval = TimeSpan.Parse(objElement.@RepetitionInterval)
            objTrigger.Repetition.Duration = TimeSpan.Parse(objElement.@RepetitionDuration)
            Return objTrigger
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class DailyTrigger
        Inherits Trigger
        Public Property DaysInterval As Short

        Public Sub New(Optional ByVal daysInterval As Short = 1)
            Me.DaysInterval = daysInterval
        End Sub

        Public Overrides ReadOnly Property TriggerType As TaskTriggerType = TaskTriggerType.Daily

        Protected Overrides Function FiresOn(ByVal dtDay As Date) As Boolean
            Return (dtDay - StartBoundary.Date).Days Mod Math.Max(CShort(1), DaysInterval) = 0
        End Function

        Friend Overrides Function ToXml() As XElement
            Dim objElement As XElement = MyBase.ToXml()
            objElement.@DaysInterval = DaysInterval.ToString
            Return objElement
        End Function
    End Class

    Public Class WeeklyTrigger
        Inherits Trigger
        Public Property DaysOfWeek As DaysOfTheWeek
        Public Property WeeksInterval As Short

        Public Sub New(Optional ByVal daysOfWeek As DaysOfTheWeek = DaysOfTheWeek.Sunday, Optional ByVal weeksInterval As Short = 1)
            Me.DaysOfWeek = daysOfWeek
            Me.WeeksInterval = weeksInterval
        End Sub

        Public Overrides ReadOnly Property TriggerType As TaskTriggerType = TaskTriggerType.Weekly

        Protected Overrides Function FiresOn(ByVal dtDay As Date) As Boolean
            Dim dtFirstWeek As Date = StartBoundary.Date.AddDays(-CInt(StartBoundary.DayOfWeek))
            Return (DaysOfWeek And CType(1 << CInt(dtDay.DayOfWeek), DaysOfTheWeek)) <> 0 AndAlso
                   ((dtDay - dtFirstWeek).Days \ 7) Mod Math.Max(CShort(1), WeeksInterval) = 0
        End Function

        Friend Overrides Function ToXml() As XElement
            Dim objElement As XElement = MyBase.ToXml()
            objElement.@DaysOfWeek = CShort(DaysOfWeek).ToString
            objElement.@WeeksInterval = WeeksInterval.ToString
            Return objElement
        End Function
    End Class

    Public Class MonthlyTrigger
        Inherits Trigger
        Public Property DaysOfMonth As Integer()
        Public Property MonthsOfYear As MonthsOfTheYear
        Public Property RunOnLastDayOfMonth As Boolean

        Public Sub New(Optional ByVal dayOfMonth As Integer = 1, Optional ByVal monthsOfYear As MonthsOfTheYear = MonthsOfTheYear.AllMonths)
            DaysOfMonth = {dayOfMonth}
            Me.MonthsOfYear = monthsOfYear
        End Sub

        Public Overrides ReadOnly Property TriggerType As TaskTriggerType = TaskTriggerType.Monthly

        Protected Overrides Function FiresOn(ByVal dtDay As Date) As Boolean
            Return (MonthsOfYear And CType(1 << (dtDay.Month - 1), MonthsOfTheYear)) <> 0 AndAlso
                   ((If(DaysOfMonth, {})).Contains(dtDay.Day) OrElse (RunOnLastDayOfMonth AndAlso dtDay.Day = Date.DaysInMonth(dtDay.Year, dtDay.Month)))
        End Function

        Friend Overrides Function ToXml() As XElement
            Dim objElement As XElement = MyBase.ToXml()
            objElement.@DaysOfMonth = String.Join(",", If(DaysOfMonth, {}))
            objElement.@MonthsOfYear = CShort(MonthsOfYear).ToString
            objElement.@RunOnLastDayOfMonth = RunOnLastDayOfMonth.ToString
            Return objElement
        End Function
    End Class

    Public Class ExecAction
        Public Property Path As String
        Public Property Arguments As String
        Public Property WorkingDirectory As String

        Public Sub New(ByVal path As String, Optional ByVal arguments As String = Nothing, Optional ByVal workingDirectory As String = Nothing)
            Me.Path = path
            Me.Arguments = arguments
            Me.WorkingDirectory = workingDirectory
        End Sub
    End Class

    Public Class TriggerCollection
        Inherits List(Of Trigger)
    End Class

    Public Class ActionCollection
        Inherits List(Of ExecAction)
    End Class

    Public Class RegistrationInfo
        Public Property Author As String
        Public Property Description As String
    End Class

    Public Class TaskPrincipal
        Public Property LogonType As TaskLogonType
        Public Property RunLevel As TaskRunLevel
    End Class

    Public Class TaskSettings
        Public Property MultipleInstances As TaskInstancesPolicy
    End Class

    Public Class TaskDefinition
        Implements IDisposable
        Public ReadOnly Property RegistrationInfo As New RegistrationInfo
        Public ReadOnly Property Principal As New TaskPrincipal
        Public ReadOnly Property Settings As New TaskSettings
        Public ReadOnly Property Triggers As New TriggerCollection
        Public ReadOnly Property Actions As New ActionCollection

        Friend Function ToXml(ByVal strName As String) As XElement
            ' WorkingDirectory is not written out, so a task read back through GetTasks or GetTask
            ' has none. The real Task Scheduler service keeps an action's working directory with
            ' the task.
            Return New XElement("Task", New XAttribute("Name", strName),
                New XElement("RegistrationInfo", New XAttribute("Author", If(RegistrationInfo.Author, "")), New XAttribute("Description", If(RegistrationInfo.Description, ""))),
                New XElement("Principal", New XAttribute("LogonType", Principal.LogonType), New XAttribute("RunLevel", Principal.RunLevel)),
                New XElement("Settings", New XAttribute("MultipleInstances", Settings.MultipleInstances)),
                New XElement("Triggers", Triggers.Select(Function(t) t.ToXml())),
                New XElement("Actions", Actions.Select(Function(a) New XElement("Exec", New XAttribute("Path", a.Path), New XAttribute("Arguments", If(a.Arguments, ""))))))
        End Function

        Friend Shared Function FromXml(ByVal objElement As XElement) As TaskDefinition
            Dim objDefinition As New TaskDefinition
            objDefinition.RegistrationInfo.Author = objElement.<RegistrationInfo>.@Author
            objDefinition.RegistrationInfo.Description = objElement.<RegistrationInfo>.@Description
            objDefinition.Principal.LogonType = [Enum].Parse(GetType(TaskLogonType), objElement.<Principal>.@LogonType)
            objDefinition.Principal.RunLevel = [Enum].Parse(GetType(TaskRunLevel), objElement.<Principal>.@RunLevel)
            objDefinition.Settings.MultipleInstances = [Enum].Parse(GetType(TaskInstancesPolicy), objElement.<Settings>.@MultipleInstances)
            objDefinition.Triggers.AddRange(objElement.<Triggers>.Elements.Select(Function(t) Trigger.FromXml(t)))
            objDefinition.Actions.AddRange(objElement.<Actions>.<Exec>.Select(Function(a) New ExecAction(a.@Path, a.@Arguments)))
            Return objDefinition
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Task
        Public ReadOnly Property Name As String
        Public ReadOnly Property Definition As TaskDefinition

        Friend Sub New(ByVal strName As String, ByVal objDefinition As TaskDefinition)
            Name = strName
            Definition = objDefinition
        End Sub

        ''' <summary>
        ''' The next time any enabled trigger fires, or DateTime.MinValue when none will.
        ''' </summary>
        Public ReadOnly Property NextRunTime As DateTime
            Get
                Dim dtNow As DateTime = DateTime.Now
                Dim dtRuns = Definition.Triggers.Select(Function(t) t.NextRun(dtNow)).Where(Function(d) d.HasValue).Select(Function(d) d.Value).ToList
                Return If(dtRuns.Count = 0, DateTime.MinValue, dtRuns.Min)
            End Get
        End Property
    End Class

    Public Class TaskCollection
        Inherits List(Of Task)
    End Class

    ''' <summary>
    ''' The root folder: the folder of task files named by the environment variable
    ''' TASK_SCHEDULER_FOLDER, else TaskScheduler in the temporary folder.
    ''' </summary>
    Public Class TaskFolder
        ''' <summary>
        ''' Here the root folder is a plain directory, created on first use and read again on every
        ''' access. In the real library, the root folder belongs to the Task Scheduler service.
        ''' </summary>
        Friend ReadOnly Property FolderPath As String
            Get
                Dim strFolder As String = Environment.GetEnvironmentVariable("TASK_SCHEDULER_FOLDER")
                If String.IsNullOrEmpty(strFolder) Then strFolder = IO.Path.Combine(IO.Path.GetTempPath(), "TaskScheduler")
                Directory.CreateDirectory(strFolder)
                Return strFolder
            End Get
        End Property

        ''' <summary>
        ''' The file of the task, whose name is matched ignoring case as the service does.
        ''' </summary>
        Private Function TaskFile(ByVal strName As String) As String
            Dim strFile As String = IO.Path.Combine(FolderPath, Uri.EscapeDataString(strName) & ".xml")
            Return If(Directory.GetFiles(FolderPath, "*.xml").FirstOrDefault(Function(f) String.Equals(f, strFile, StringComparison.OrdinalIgnoreCase)), strFile)
        End Function

        ''' <summary>
        ''' The definition is written exactly as given, with no checks. The real call hands it to
        ''' the Task Scheduler service, which can reject an invalid definition by throwing.
        ''' </summary>
        Public Function RegisterTaskDefinition(ByVal strName As String, ByVal objDefinition As TaskDefinition) As Task
            If File.Exists(TaskFile(strName)) Then File.Delete(TaskFile(strName))
            objDefinition.ToXml(strName).Save(TaskFile(strName))
            Return New Task(strName, objDefinition)
        End Function

        Public Function GetTasks(Optional ByVal objFilter As Regex = Nothing) As TaskCollection
            Dim objTasks As New TaskCollection
            For Each strFile As String In Directory.GetFiles(FolderPath, "*.xml")
                Dim objElement As XElement = XElement.Load(strFile)
                If objFilter Is Nothing OrElse objFilter.IsMatch(objElement.@Name) Then objTasks.Add(New Task(objElement.@Name, TaskDefinition.FromXml(objElement)))
            Next
            Return objTasks
        End Function

        Public Sub DeleteTask(ByVal strName As String, Optional ByVal blnExceptionOnNotExists As Boolean = True)
            If File.Exists(TaskFile(strName)) Then
                File.Delete(TaskFile(strName))
            ElseIf blnExceptionOnNotExists Then
                Throw New FileNotFoundException("The task does not exist.", strName)
            End If
        End Sub
    End Class

    Public Class TaskService
        Implements IDisposable
        Public ReadOnly Property RootFolder As New TaskFolder

        Public Function NewTask() As TaskDefinition
            Return New TaskDefinition
        End Function

        ''' <summary>
        ''' The task of that name (ignoring case), or Nothing.
        ''' </summary>
        Public Function GetTask(ByVal strName As String) As Task
            Return RootFolder.GetTasks().FirstOrDefault(Function(t) String.Equals(t.Name, strName, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' The stub holds nothing to release; the real TaskService frees its connection to the Task
        ''' Scheduler service here.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
