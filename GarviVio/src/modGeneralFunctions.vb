Imports System.Globalization
Imports System.IO

''' <summary>
''' Date and time texts, the log files and small text helpers shared by every part.
''' </summary>
Public Module modGeneralFunctions
    ''' <summary>
    ''' The folder beside the program that holds the error, XML and schedule logs.
    ''' </summary>
    Private ReadOnly Property LogFolder As String
        Get
            Dim strFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Log")
            If Not Directory.Exists(strFolder) Then Directory.CreateDirectory(strFolder)
            Return strFolder
        End Get
    End Property

    ''' <summary>
    ''' The "yyyy-MM-dd HH:mm:ss" text that the SQLite and SQL Server comparisons rely on.
    ''' </summary>
    Public Function TranslateDateTime(ByVal objDateTime As Object) As String
        Return CDate(objDateTime).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The date as "yyyy-MM-dd", or in a format such as "DDMMYYYY", "MMYYYY" or "YYYY".
    ''' </summary>
    Public Function TranslateDate(ByVal objDate As Object, Optional ByVal strFormat As String = "yyyy-MM-dd") As String
        Return CDate(objDate).ToString(strFormat.Replace("DD", "dd").Replace("YYYY", "yyyy"), CultureInfo.InvariantCulture)
    End Function

    Public Function TranslateTime(ByVal objTime As Object) As String
        Return CDate(objTime).ToString("HH:mm:ss", CultureInfo.InvariantCulture)
    End Function

    Public Sub WriteErrorLogFile(ByVal strMessage As String)
        Try
            File.AppendAllText(Path.Combine(LogFolder, "ErrorLog_" & Now.ToString("yyyyMMdd") & ".txt"), TranslateDateTime(Now) & " " & strMessage & Environment.NewLine)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Adds one Log element with the seven fields to ErrorLog.xml.
    ''' </summary>
    Public Sub WriteErrorLogFileXml(ByVal strModule As String, ByVal strSource As String, ByVal strActivity As String, ByVal strConnection As String, ByVal strQuery As String, ByVal strLogDateTime As String, ByVal strError As String)
        Try
            Dim strFile As String = Path.Combine(LogFolder, "ErrorLog.xml")
            Dim objDocument As XDocument = If(File.Exists(strFile), XDocument.Load(strFile), New XDocument(New XElement("ErrorLog")))
            objDocument.Root.Add(New XElement("Log",
                                              New XElement("Module", strModule),
                                              New XElement("Source", strSource),
                                              New XElement("Activity", strActivity),
                                              New XElement("Connection", strConnection),
                                              New XElement("Query", strQuery),
                                              New XElement("LogDateTime", If(strLogDateTime = String.Empty, TranslateDateTime(Now), strLogDateTime)),
                                              New XElement("Error", strError)))
            objDocument.Save(strFile)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Appends a line to the log named strLogName, e.g. "Schedule" writes Log\Schedule.txt.
    ''' </summary>
    Public Sub UpdateScheduleLog(ByVal strMessage As String, ByVal strLogName As String)
        Try
            File.AppendAllText(Path.Combine(LogFolder, strLogName & ".txt"), TranslateDateTime(Now) & " " & strMessage & Environment.NewLine)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Doubles single quotes so the text stays one SQL string literal.
    ''' </summary>
    Public Function ReplaceStr1(ByVal strText As String) As String
        Return (strText & "").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Reports progress with strProgress as its text. A negative record reports 0 percent.
    ''' </summary>
    Public Sub UpdateProgressBar(ByVal CurrentRecord As Long, ByVal TotalRecord As Long, ByVal objBackgroundWorker As System.ComponentModel.BackgroundWorker)
        If objBackgroundWorker Is Nothing OrElse Not objBackgroundWorker.WorkerReportsProgress Then Exit Sub
        Try
            objBackgroundWorker.ReportProgress(If(CurrentRecord < 0 OrElse TotalRecord <= 0, 0, CInt(CurrentRecord / TotalRecord * 100)), strProgress)
        Catch ex As Exception
        End Try
    End Sub
End Module
