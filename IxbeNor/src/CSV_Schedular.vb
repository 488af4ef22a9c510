Imports GarviVio.modGeneralFunctions
Imports GarviVio.modSQLite
Imports GarviVio.modDeclaration
Imports GarviVio.modSQL
Imports GarviVio.modReportFunctions
Imports System.Globalization
Imports GarviVio
''' <summary>
''' Windows form that runs one import and then ends the process. Load keeps the first command-line
''' argument and starts tmrLoad. The timer tick reads the source's configuration from SQLite,
''' collects CSV files from a local folder or over FTP into the CSV_FILE folder, and inserts new
''' rows into the SQL table CSV_Data.
''' </summary>
Public NotInheritable Class CSV_Schedular

    ''' <summary>
    ''' Holds only the first command-line argument. The tick parses it as the SourceId.
    ''' </summary>
    Dim strArgumentsParameter As String
    Dim strQuery, strColString, strValueString As String
    ''' <summary>
    ''' Only row 0 of this table is read. That row supplies SourceFileAction, CSV_Separator,
    ''' DateTimeCol and SourceId for every file-configuration row.
    ''' </summary>
    Private MySource_Config_DataTable As DataTable
    Private MySource_Config_Files_DataTable As DataTable
    Private MyCSVDataTable As DataTable
    Dim MyCSVDateTime As Date
    Dim strStep As String
    ''' <summary>
    ''' Holds either a filtered copy of MyCSVDataTable or the same object when no last time is
    ''' stored, so disposing one can dispose both.
    ''' </summary>
    Private MyCSVLogData As DataTable
    Private MyDataTable As DataTable
    Dim objFiles() As String
    Dim strFilePath As String
    Dim intColLoopIndex As Integer
    ''' <summary>
    ''' Per-row high-water time. It is reloaded for each file from the configuration row, which is
    ''' updated after each file, so it carries over between files in the same folder.
    ''' </summary>
    Dim strLastLogDatetime As String
    Dim strRowLogDatetime As String
    Dim intDataLogLoopIndex As Long
    Dim FileName As String = "Schedule"
    ''' <summary>
    ''' If no argument is given, the process ends here and the timer never fires. The Catch discards
    ''' any error from reading the arguments.
    ''' </summary>
    Private Sub CSV_Schedular_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        UpdateScheduleLog("CSV SCHEDULE LOADED: " & TranslateDateTime(Now), FileName)
        Try
            For Each Parameter As String In My.Application.CommandLineArgs
                strArgumentsParameter = Parameter
                ' The work is left to the timer, so it starts only after Load has returned.
                tmrLoad.Enabled = True
                Exit For
            Next
            If strArgumentsParameter Is Nothing Then
                UpdateScheduleLog("CSV SCHEDULE UNABLE TO FIND SourceId as Parameter", FileName)
                End
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub tmrLoad_Tick(sender As Object, e As EventArgs) Handles tmrLoad.Tick
        ' Disabled first so the import runs once; the End at the close of the tick then exits the
        ' process.
        tmrLoad.Enabled = False

        UpdateScheduleLog("CSV SCHEDULE ON: " & TranslateDateTime(Now), FileName)
        Dim lngSourceId As Long
        ' Parsing to Long means only a number is concatenated into the two SQLite queries below.
        If Not Long.TryParse(strArgumentsParameter, lngSourceId) Then
            UpdateScheduleLog("CSV SCHEDULE INVALID SourceId: " & strArgumentsParameter, FileName)
            End
        End If
        strQuery = "SELECT * FROM Source_Config WHERE SourceId=" & lngSourceId
        MySource_Config_DataTable = GetSQLiteDataTable(strQuery, strConfigDBName, False, Nothing)

        strQuery = "SELECT * FROM Source_Config_Files WHERE SourceId=" & lngSourceId
        MySource_Config_Files_DataTable = GetSQLiteDataTable(strQuery, strConfigDBName, False, Nothing)
        If MySource_Config_Files_DataTable Is Nothing Then
            UpdateScheduleLog("UNABLE TO FIND RECORDS FOR Source_Config_Files", FileName)
            End
        End If
        For i As Integer = 0 To MySource_Config_Files_DataTable.Rows.Count - 1
            Dim objNetworkCredential As Net.NetworkCredential

            ' FTP rows download into CSV_FILE, then list every file in that folder, including
            ' files left there by earlier rows or runs.
            If MySource_Config_Files_DataTable.Rows(i)("FTP_URL").ToString <> String.Empty Then
                objNetworkCredential = New System.Net.NetworkCredential(MySource_Config_Files_DataTable.Rows(i)("FTP_UserName").ToString, MySource_Config_Files_DataTable.Rows(i)("FTP_Password").ToString)
                Try
                    If Not IO.Directory.Exists(Application.StartupPath & "\CSV_FILE") Then IO.Directory.CreateDirectory(Application.StartupPath & "\CSV_FILE")
                Catch ex As Exception
                End Try
                DownloadFtpDirectory(MySource_Config_Files_DataTable.Rows(i)("FTP_URL").ToString & MySource_Config_Files_DataTable.Rows(i)("FilePath").ToString, objNetworkCredential, Application.StartupPath & "\CSV_FILE")
                objFiles = IO.Directory.GetFiles(Application.StartupPath & "\CSV_FILE")
            Else
                ' Local rows read the configured folder directly; a missing folder skips only this
                ' configuration row.
                strFilePath = MySource_Config_Files_DataTable.Rows(i)("FilePath")
                If Not IO.Directory.Exists(strFilePath) Then
                    UpdateScheduleLog(strFilePath & " FOLDER NOT FOUND", FileName)
                    Continue For
                End If
                objFiles = IO.Directory.GetFiles(MySource_Config_Files_DataTable.Rows(i)("FilePath"))
            End If
            ' Files are handled in name order, ignoring case. Each file's filter uses the time
            ' stored after the file before it.
            Array.Sort(objFiles, StringComparer.OrdinalIgnoreCase)
            For Each file As String In objFiles
                ' Only local files are brought into CSV_FILE here; FTP files are already there.
                If MySource_Config_Files_DataTable.Rows(i)("FTP_URL").ToString = String.Empty Then
                    Try
                        If Not IO.Directory.Exists(Application.StartupPath & "\CSV_FILE") Then IO.Directory.CreateDirectory(Application.StartupPath & "\CSV_FILE")
                        ' The target name is upper-cased, so "data.csv" becomes "DATA.CSV". An
                        ' existing copy is deleted first because File.Move fails when the target
                        ' exists.
                        If IO.File.Exists(Application.StartupPath & "\CSV_FILE\" & IO.Path.GetFileName(file.ToUpper)) Then
                            IO.File.Delete(Application.StartupPath & "\CSV_FILE\" & IO.Path.GetFileName(file.ToUpper))
                        End If

                        ' "M" moves the source file away. Any other value copies it, so the
                        ' original is seen again next run and only the date filter keeps its old
                        ' rows out.
                        If MySource_Config_DataTable.Rows(0)("SourceFileAction").ToString = "M" Then
                            System.IO.File.Move(file, Application.StartupPath & "\CSV_FILE\" & IO.Path.GetFileName(file.ToUpper))
                        Else
                            IO.File.Copy(file, Application.StartupPath & "\CSV_FILE\" & IO.Path.GetFileName(file.ToUpper), True)
                        End If
                    Catch ex As Exception
                        UpdateScheduleLog(strFilePath & " UNABLE TO MOVE:- " & ex.Message, FileName)
                        UpdateScheduleLog(strArgumentsParameter & " Parameter " & MySource_Config_DataTable.Rows.Count, FileName)
                        Continue For
                    End Try
                End If

                ' Every later step reads the upper-cased copy in CSV_FILE, never the original
                ' path.
                MyCSVDataTable = CSVToDataTable(Application.StartupPath & "\CSV_FILE\" & IO.Path.GetFileName(file.ToUpper), MySource_Config_DataTable.Rows(0)("CSV_Separator"), 0)
                If MyCSVDataTable Is Nothing Then
                    UpdateScheduleLog(file & " UNABLE TO READ", FileName)
                    If MyDataTable IsNot Nothing Then MyDataTable.Dispose()
                    If MyCSVLogData IsNot Nothing Then MyCSVLogData.Dispose()
                    If MyCSVDataTable IsNot Nothing Then MyCSVDataTable.Dispose()
                    Continue For
                End If
                ' Concatenating "" turns a DBNull value into an empty string, which means no time
                ' has been stored yet.
                strLastLogDatetime = (MySource_Config_Files_DataTable.Rows(i)("LastDataLogDateTime") & "")
                UpdateScheduleLog(strLastLogDatetime, FileName)
                If strLastLogDatetime <> String.Empty Then
                    Try
                        ' Builds a DataTable.Select filter keeping rows whose DateTimeCol is later
                        ' than the stored time. When no row matches, CopyToDataTable throws on the
                        ' empty result, so the file is logged and skipped.
                        strQuery = MySource_Config_DataTable.Rows(0)("DateTimeCol").ToString & " > '" & TranslateDateTime(strLastLogDatetime) & "'"
                        MyCSVLogData = MyCSVDataTable.Select(strQuery).CopyToDataTable()
                    Catch ex As Exception
                        UpdateScheduleLog(file & vbNewLine & ex.Message, FileName)
                        If MyDataTable IsNot Nothing Then MyDataTable.Dispose()
                        If MyCSVLogData IsNot Nothing Then MyCSVLogData.Dispose()
                        If MyCSVDataTable IsNot Nothing Then MyCSVDataTable.Dispose()
                        Continue For
                    End Try
                Else
                    ' With no stored time, every row of the file is imported.
                    MyCSVLogData = MyCSVDataTable
                End If

                ' Called for this SourceId before strSQlConnectionString is read below.
                GetSqlconnectionString(MySource_Config_DataTable.Rows(0)("SourceId").ToString, False, Nothing)
                ' Returns one row per CSV_Data column. The code relies on the order of these rows.
                strQuery = "Select column_name from information_schema.columns where table_name='CSV_Data'"
                MyDataTable = GetSQLDataTable(strQuery, strSQlConnectionString, True, Nothing)
                If MyDataTable Is Nothing Then
                    UpdateScheduleLog("UNABLE TO GET CSV_Data COL COUNT", FileName)
                    If MyDataTable IsNot Nothing Then MyDataTable.Dispose()
                    If MyCSVLogData IsNot Nothing Then MyCSVLogData.Dispose()
                    If MyCSVDataTable IsNot Nothing Then MyCSVDataTable.Dispose()
                    Continue For
                End If
                ' CSV_Data must have exactly two more columns than the CSV. For example, 7 table
                ' columns require 5 CSV columns: column 0 is left out of the insert, column 1
                ' receives UnitId, and columns 2 to 6 receive the CSV values.
                If (MyDataTable.Rows.Count - 2 <> MyCSVLogData.Columns.Count) Then
                    UpdateScheduleLog("SQL DB STRUTURE AND CSV FILE COL COUNT MISMATCH", FileName)
                    If MyDataTable IsNot Nothing Then MyDataTable.Dispose()
                    If MyCSVLogData IsNot Nothing Then MyCSVLogData.Dispose()
                    If MyCSVDataTable IsNot Nothing Then MyCSVDataTable.Dispose()
                    Continue For
                End If
                strColString = String.Empty
                ' Starts at 1, so the first listed column is never named in the INSERT.
                For intColLoopIndex = 1 To MyDataTable.Rows.Count - 1
                    If strColString <> String.Empty Then strColString = strColString & ","
                    strColString = strColString & "[" & MyDataTable.Rows(intColLoopIndex)("column_name") & "]"
                Next
                strColString = "INSERT INTO CSV_Data (" & strColString & ")"

                For intDataLogLoopIndex = 0 To MyCSVLogData.Rows.Count - 1
                    Try
                        strValueString = String.Empty
                        strStep = "1"
                        For intColLoopIndex = 0 To MyCSVLogData.Columns.Count - 1
                            strStep = intColLoopIndex
                            Try
                                If strValueString <> String.Empty Then strValueString = strValueString & ","
                                If MyCSVLogData.Columns(intColLoopIndex).ColumnName = MySource_Config_DataTable.Rows(0)("DateTimeCol").ToString Then
                                    ' Rewrites a time given as day/month/year with a 24-hour clock
                                    ' into year-month-day order inside the table. Values in any
                                    ' other layout are left unchanged for the IsDate test.
                                    If Date.TryParseExact(MyCSVLogData.Rows(intDataLogLoopIndex)(intColLoopIndex), "dd/MM/yyyy HH:mm:ss", CultureInfo.CurrentCulture, DateTimeStyles.None, MyCSVDateTime) Then
                                        strStep = strStep & "-1"
                                        MyCSVLogData.Rows(intDataLogLoopIndex)(intColLoopIndex) = MyCSVDateTime.ToString("yyyy-MM-dd HH:mm:ss")
                                    End If

                                    ' A row whose time cell is not a date is skipped without an
                                    ' insert and without moving the high-water time.
                                    If Not IsDate(MyCSVLogData.Rows(intDataLogLoopIndex)(intColLoopIndex)) Then
                                        strStep = strStep & "-2-" & MyCSVLogData.Rows(intDataLogLoopIndex)(intColLoopIndex).ToString
                                        GoTo NextDataLogRow
                                    End If
                                    ' Kept in strRowLogDatetime for the high-water comparison
                                    ' after the insert.
                                    strRowLogDatetime = TranslateDateTime(ReplaceStr1(MyCSVLogData.Rows(intDataLogLoopIndex)(intColLoopIndex).ToString.Trim & ""))
                                    strStep = strStep & "-2-1-" & strRowLogDatetime
                                    strValueString = strValueString & "'" & strRowLogDatetime & "'"
                                Else
                                    strStep = strStep & "-3-"
                                    strValueString = strValueString & "'" & ReplaceStr1(MyCSVLogData.Rows(intDataLogLoopIndex)(intColLoopIndex).ToString.Trim & "") & "'"
                                End If
                            Catch ex As Exception
                                ' A failing cell becomes an empty quoted value, so the column
                                ' count still matches and the row is still inserted.
                                strValueString = strValueString & "'" & "'"
                                UpdateScheduleLog("COLUMN LOOP " & vbNewLine & strQuery & vbNewLine & ex.Message, FileName)
                            End Try
                        Next
                        strStep = strStep & "-4-"
                        ' UnitId is always the first value, or '' when the configuration row has
                        ' none.
                        If MySource_Config_Files_DataTable.Rows(i)("UnitId") & "" = String.Empty Then
                            strValueString = " VALUES ('" & "'" & "," & strValueString & ")"
                        Else
                            strValueString = " VALUES ('" & MySource_Config_Files_DataTable.Rows(i)("UnitId") & "'," & strValueString & ")"
                        End If

                        strStep = strStep & "-5-"

                        strQuery = strColString & strValueString
                        strStep = strStep & "-6-"
                        ' A failed insert ends the file's import, so the stored time stays below the
                        ' row and the next run tries it again. The stored time is the newest row
                        ' inserted.
                        If InsertSQLRecordQuery(strQuery, strSQlConnectionString, False) = 0 Then Exit For
                        ' The comparison is between strings, not dates.
                        If strRowLogDatetime > strLastLogDatetime Then strLastLogDatetime = strRowLogDatetime
                    Catch ex As Exception
                        ' strStep shows where the row stopped. It begins with the last column
                        ' index, then "-1" (reformatted), "-2-1-" (time accepted) or "-3-" (plain
                        ' column), then "-4-" to "-6-" once the query is built. For example,
                        ' "4-3--4--5--6-" failed at or after the insert.
                        UpdateScheduleLog("DATA LOG LOOP " & strStep & vbNewLine & strQuery & vbNewLine & ex.Message, FileName)
                    End Try
NextDataLogRow:
                Next
                ' Saved per SourceFileId in the SQLite configuration. It is also written into the
                ' in-memory row, so the next file in this folder filters against it.
                strQuery = "Update Source_Config_Files SET LastDataLogDateTime='" & strLastLogDatetime & "' WHERE SourceFileId=" & MySource_Config_Files_DataTable.Rows(i)("SourceFileId")
                UpdateSQLLiteTabelQuery(strQuery, strConfigDBName, False)
                MySource_Config_Files_DataTable.Rows(i)("LastDataLogDateTime") = strLastLogDatetime
            Next
            ' Runs once per configuration row, so it disposes only the tables left by that row's
            ' last file.
            If MyDataTable IsNot Nothing Then MyDataTable.Dispose()
            If MyCSVLogData IsNot Nothing Then MyCSVLogData.Dispose()
            If MyCSVDataTable IsNot Nothing Then MyCSVDataTable.Dispose()
        Next

        End
    End Sub

    ''' <summary>
    ''' First lists the remote directory with ListDirectoryDetails, then downloads each listed entry
    ''' into localPath. Errors are written with WriteErrorLogFile and never reach the caller.
    ''' </summary>
    Private Sub DownloadFtpDirectory(url As String, credentials As System.Net.NetworkCredential, localPath As String)
        Dim request As System.Net.FtpWebRequest = System.Net.FtpWebRequest.Create(url)
        request.Method = System.Net.WebRequestMethods.Ftp.ListDirectoryDetails

        request.Credentials = credentials

        Dim response As System.Net.FtpWebResponse
        Dim responseStream As IO.Stream
        Dim reader As IO.StreamReader

        Dim names As New List(Of String)()

        Try
            response = request.GetResponse()
            responseStream = response.GetResponseStream()
            reader = New IO.StreamReader(responseStream)

            While Not reader.EndOfStream
                names.Add(reader.ReadLine())
            End While
        Catch e As Exception
            ' If listing fails, nothing is downloaded. The caller still processes whatever is
            ' already in CSV_FILE.
            response?.Dispose()
            WriteErrorLogFile("Connecting " & vbNewLine & e.Message)
            Return
        End Try

        response?.Dispose()
        responseStream?.Dispose()
        ' The listing request is aborted before the variable is reused for each download.
        request?.Abort()

        For Each line As String In names
            Dim values As String()

            Dim remoteFileName As String
            Dim fileStream As IO.FileStream

            Try
                ' The split is limited to 9 parts, so the name is the ninth field and any spaces
                ' inside it stay intact. A line with fewer fields throws at values(8); the error
                ' is logged and that line is skipped.
                values = line.Split(New Char() {" "c}, 9, StringSplitOptions.RemoveEmptyEntries)
                remoteFileName = values(8)
                ' If the URL already names this file, as when it points at a single file, it is
                ' used unchanged. Otherwise the name is appended, which needs the URL to end in
                ' "/".
                If url.EndsWith("/" & remoteFileName) Then
                    request = System.Net.WebRequest.Create(url)
                Else
                    request = System.Net.WebRequest.Create(url & remoteFileName)
                End If
                request.Method = System.Net.WebRequestMethods.Ftp.DownloadFile
                request.Credentials = credentials
                response = request.GetResponse()
                responseStream = response.GetResponseStream()
                reader = New IO.StreamReader(responseStream)
                ' File.Create overwrites any local file with the same name.
                fileStream = IO.File.Create(IO.Path.Combine(localPath, remoteFileName))

                ' VB array bounds are inclusive, so this buffer holds 32769 bytes.
                Dim buffer As Byte() = New Byte(32768) {}
                Dim bytesRead As Integer

                ' Reads until Read returns 0, which marks the end of the remote stream.
                bytesRead = responseStream.Read(buffer, 0, buffer.Length)
                While bytesRead > 0
                    fileStream.Write(buffer, 0, bytesRead)
                    bytesRead = responseStream.Read(buffer, 0, buffer.Length)
                End While
            Catch e As Exception
                WriteErrorLogFile("Downloading " & vbNewLine & e.Message)
            End Try

            ' Released after each entry, whether or not the download succeeded.
            fileStream?.Dispose()
            responseStream?.Dispose()
            request?.Abort()
        Next
    End Sub
End Class
