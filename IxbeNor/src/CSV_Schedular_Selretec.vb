Imports GarviVio.modGeneralFunctions
Imports GarviVio.modSQLite
Imports GarviVio.modSQL
Imports GarviVio.modDeclaration
Imports GarviVio.modReportFunctions


''' <summary>
''' Imports CSV log files for one source into a SQL Server table named CSV_Data, then ends the
''' process. Load takes the source id from the first command-line argument and starts tmrLoad, and
''' the timer tick does the work. The tick reads the source and its file folders from the SQLite
''' config database. For each folder it downloads over FTP or copies local files into a
''' per-SourceFileId folder under the startup path. It then parses each CSV, keeps rows newer than
''' the folder's LastDataLogDateTime, inserts them and stores the newest inserted time. Class-level
''' fields carry the tables, the query text and a step marker between these stages and into the
''' error logs.
''' </summary>
Public Class CSV_Schedular_Selretec
    Dim strArgumentsParameter As String
    Dim strQuery As String
    Dim strColString As String
    Dim strValueString As String
    Dim MySource_Config_DataTable As DataTable
    Dim MySource_Config_Files_DataTable As DataTable
    Dim MyCSVDataTable As DataTable
    Dim MyCSVDateTime As DateTime
    ''' <summary>
    ''' Progress marker for the current row, logged when the row fails. It restarts at the column
    ''' index for each column, so a row whose last column took the plain-value branch ends as
    ''' "N-3--4--5--6-" before the insert.
    ''' </summary>
    Dim strStep As String
    Dim MyCustomCSVDataTable As DataTable
    Dim MyCSVLogData As DataTable
    Dim MyDataTable As DataTable
    Dim objFiles() As String
    Dim strFilePath As String
    Dim intColLoopIndex As Integer
    ''' <summary>
    ''' Starts each folder from its stored LastDataLogDateTime and rises to each inserted row's
    ''' time. The comparison at the insert is a string comparison, so ordering is textual.
    ''' </summary>
    Dim strLastLogDatetime As String
    Dim strRowLogDatetime As String
    Dim intDataLogLoopIndex As Long
    Dim FileName As String = "Schedule"
    ''' <summary>
    ''' Only the first command-line argument is read. Enabling the timer moves the import out of
    ''' Load. With no argument the process logs and ends.
    ''' </summary>
    Private Sub CSV_Schedular_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        UpdateScheduleLog("CSV SCHEDULE LOADED: " & TranslateDateTime(Now), FileName)
        Try
            For Each Item In My.Application.CommandLineArgs
                strArgumentsParameter = Item.ToString
                tmrLoad.Enabled = True
                Exit For
            Next
            If strArgumentsParameter Is Nothing Then
                UpdateScheduleLog("CSV SCHEDULE UNABLE TO FIND SourceId as Parameter", FileName)
                End
            End If
        Catch ex As Exception
            ' Any exception while reading arguments is ignored, leaving the timer state as it was.
            Exit Try
        End Try

    End Sub

    Private Sub tmrLoad_Tick(sender As Object, e As EventArgs) Handles tmrLoad.Tick
        ' Disabled first so the tick body runs once.
        tmrLoad.Enabled = False
        UpdateScheduleLog("CSV SCHEDULE ON: " & TranslateDateTime(Now), FileName)
        Dim lngSourceId As Long
        ' A non-numeric argument ends the process before the argument is concatenated into the
        ' config queries below.
        If Not Long.TryParse(strArgumentsParameter, lngSourceId) Then
            UpdateScheduleLog("CSV SCHEDULE INVALID SourceId PARAMETER", FileName)
            End
        End If
        strQuery = "SELECT * FROM Source_Config WHERE SourceId=" & strArgumentsParameter
        ' Later code reads Rows(0) of this table for SourceFileAction, CSV_Separator, DateTimeCol
        ' and SourceId, so the source is expected to have a config row.
        MySource_Config_DataTable = GetSQLiteDataTable(strQuery, strConfigDBName, False)
        strQuery = "SELECT * FROM Source_Config_Files WHERE SourceId=" & strArgumentsParameter
        MySource_Config_Files_DataTable = GetSQLiteDataTable(strQuery, strConfigDBName, False)
        ' Only Nothing stops here; an empty table skips the loop and reaches End with nothing
        ' imported.
        If MySource_Config_Files_DataTable Is Nothing Then
            UpdateScheduleLog("UNABLE TO FIND RECORDS FOR Source_Config_Files", FileName)
            End
        End If
        For intFileIndex = 0 To MySource_Config_Files_DataTable.Rows.Count - 1
            Dim credentials As System.Net.NetworkCredential
            ' A non-empty FTP_URL means the folder is remote: it is downloaded into the local
            ' SourceFileId folder and files are read from there. Otherwise FilePath is a local
            ' folder.
            If Not MySource_Config_Files_DataTable.Rows(intFileIndex)("FTP_URL").ToString() = String.Empty Then
                credentials = New System.Net.NetworkCredential(MySource_Config_Files_DataTable.Rows(intFileIndex)("FTP_UserName").ToString(), MySource_Config_Files_DataTable.Rows(intFileIndex)("FTP_Password").ToString())
                Try
                    ' A failure to create the folder is ignored; the download and file listing
                    ' that follow then depend on whether it exists.
                    If Not IO.Directory.Exists(Application.StartupPath & "\CSV_FILE\" & MySource_Config_Files_DataTable.Rows(intFileIndex)("SourceFileId").ToString()) Then
                        IO.Directory.CreateDirectory(Application.StartupPath & "\CSV_FILE\" & MySource_Config_Files_DataTable.Rows(intFileIndex)("SourceFileId").ToString())
                    End If
                Catch ex As Exception
                    Exit Try
                End Try
                ' FTP_URL and FilePath are joined with no separator added, so any slash between
                ' them must already be in the stored values.
                DownloadFtpDirectory(MySource_Config_Files_DataTable.Rows(intFileIndex)("FTP_URL").ToString() & MySource_Config_Files_DataTable.Rows(intFileIndex)("FilePath").ToString(), credentials, Application.StartupPath & "\CSV_FILE\" & MySource_Config_Files_DataTable.Rows(intFileIndex)("SourceFileId").ToString())
                ' Lists every file in the local folder, so files left there by earlier runs are
                ' processed again, filtered only by the stored time.
                objFiles = IO.Directory.GetFiles(Application.StartupPath & "\CSV_FILE\" & MySource_Config_Files_DataTable.Rows(intFileIndex)("SourceFileId").ToString())
            Else
                strFilePath = MySource_Config_Files_DataTable.Rows(intFileIndex)("FilePath")
                If Not IO.Directory.Exists(strFilePath) Then
                    UpdateScheduleLog(strFilePath & " FOLDER NOT FOUND", FileName)
                    Continue For
                End If
                objFiles = IO.Directory.GetFiles(MySource_Config_Files_DataTable.Rows(intFileIndex)("FilePath"))
            End If
            ' Files are processed in case-insensitive name order, which sets the order in which
            ' rows reach the stored time.
            Array.Sort(objFiles, StringComparer.OrdinalIgnoreCase)
            For Each file As String In objFiles
                ' Only local sources are copied or moved here; FTP files were already written to
                ' the target folder by the download.
                If MySource_Config_Files_DataTable.Rows(intFileIndex)("FTP_URL").ToString() = String.Empty Then
                    Try
                        If Not IO.Directory.Exists(Application.StartupPath & "\CSV_FILE\" & MySource_Config_Files_DataTable.Rows(intFileIndex)("SourceFileId").ToString()) Then
                            IO.Directory.CreateDirectory(Application.StartupPath & "\CSV_FILE\" & MySource_Config_Files_DataTable.Rows(intFileIndex)("SourceFileId").ToString())
                        End If
                        ' The target name is the upper-cased file name. An existing target is
                        ' deleted first because File.Move does not overwrite.
                        If IO.File.Exists(Application.StartupPath & "\CSV_FILE\" & MySource_Config_Files_DataTable.Rows(intFileIndex)("SourceFileId").ToString() & "\" & IO.Path.GetFileName(file.ToUpper())) Then
                            IO.File.Delete(Application.StartupPath & "\CSV_FILE\" & MySource_Config_Files_DataTable.Rows(intFileIndex)("SourceFileId").ToString() & "\" & IO.Path.GetFileName(file.ToUpper()))
                        End If
                        ' "M" moves the file out of the source folder; any other value copies it
                        ' and leaves the original.
                        If MySource_Config_DataTable.Rows(0)("SourceFileAction").ToString = "M" Then
                            IO.File.Move(file, Application.StartupPath & "\CSV_FILE\" & MySource_Config_Files_DataTable.Rows(intFileIndex)("SourceFileId").ToString() & "\" & IO.Path.GetFileName(file.ToUpper()))
                        Else
                            IO.File.Copy(file, Application.StartupPath & "\CSV_FILE\" & MySource_Config_Files_DataTable.Rows(intFileIndex)("SourceFileId").ToString() & "\" & IO.Path.GetFileName(file.ToUpper()), True)
                        End If
                    Catch ex As Exception
                        ' On a copy or move failure the file is logged and skipped.
                        UpdateScheduleLog(strFilePath & " UNABLE TO MOVE:- " & ex.Message, FileName)
                        UpdateScheduleLog(strArgumentsParameter & " Parameter " & MySource_Config_DataTable.Rows.Count, FileName)
                        Continue For
                    End Try

                End If
                ' Reads the local copy using the configured separator; Nothing signals the file
                ' could not be read.
                MyCSVDataTable = CSVToDataTable(Application.StartupPath & "\CSV_FILE\" & MySource_Config_Files_DataTable.Rows(intFileIndex)("SourceFileId").ToString() & "\" & IO.Path.GetFileName(file.ToUpper()), MySource_Config_DataTable.Rows(0)("CSV_Separator"), 0)
                If MyCSVDataTable Is Nothing Then
                    UpdateScheduleLog(file & " UNABLE TO READ", FileName)
                    ' Disposes tables left from the previous file before skipping this one.
                    If Not MyDataTable Is Nothing Then MyDataTable.Dispose()
                    If Not MyCSVLogData Is Nothing Then MyCSVLogData.Dispose()
                    If Not MyCSVDataTable Is Nothing Then MyCSVDataTable.Dispose()
                    Continue For
                End If
                ' Appending "" turns a null stored time into an empty string, which selects the
                ' full-import branch below.
                strLastLogDatetime = MySource_Config_Files_DataTable.Rows(intFileIndex)("LastDataLogDateTime") & ""
                UpdateScheduleLog(strLastLogDatetime, FileName)
                If Not strLastLogDatetime = String.Empty Then
                    Try
                        MyCustomCSVDataTable = FormatData(MyCSVDataTable)
                        ' The filter compares LogDateTime as text. When no row is newer,
                        ' CopyToDataTable throws, and the catch logs and skips the file.
                        strQuery = "LogDateTime > '" & TranslateDateTime(strLastLogDatetime) & "'"
                        MyCSVLogData = MyCustomCSVDataTable.Select(strQuery).CopyToDataTable()
                    Catch ex As Exception
                        UpdateScheduleLog(file & vbCrLf & ex.Message, FileName)
                        If Not MyDataTable Is Nothing Then MyDataTable.Dispose()
                        If Not MyCSVLogData Is Nothing Then MyCSVLogData.Dispose()
                        If Not MyCSVDataTable Is Nothing Then MyCSVDataTable.Dispose()
                        Continue For
                    End Try
                Else
                    ' With no stored time, every row of the file is imported.
                    MyCSVLogData = FormatData(MyCSVDataTable)
                End If
                Call GetSqlconnectionString(MySource_Config_DataTable.Rows(0)("SourceId").ToString(), False)
                ' The first column returned is left out of the insert list below, and the second
                ' receives UnitId.
                strQuery = "Select column_name from information_schema.columns where table_name='CSV_Data'"
                MyDataTable = GetSQLDataTable(strQuery, strSQlConnectionString, True)
                If MyDataTable Is Nothing Then
                    UpdateScheduleLog("UNABLE TO GET CSV_Data COL COUNT", FileName)
                    If Not MyDataTable Is Nothing Then MyDataTable.Dispose()
                    If Not MyCSVLogData Is Nothing Then MyCSVLogData.Dispose()
                    If Not MyCSVDataTable Is Nothing Then MyCSVDataTable.Dispose()
                    Continue For
                End If
                ' For example, a 10-column CSV gains LogDateTime to give 11 columns. CSV_Data then
                ' needs 12 columns: one skipped, one for UnitId and ten for the CSV values. That
                ' gives 12-2 = 11-1 = 10.
                If Not (MyDataTable.Rows.Count - 2) = (MyCSVLogData.Columns.Count - 1) Then
                    UpdateScheduleLog("SQL DB STRUTURE AND CSV FILE COL COUNT MISMATCH", FileName)
                    If Not MyDataTable Is Nothing Then MyDataTable.Dispose()
                    If Not MyCSVLogData Is Nothing Then MyCSVLogData.Dispose()
                    If Not MyCSVDataTable Is Nothing Then MyCSVDataTable.Dispose()
                    Continue For
                End If
                strColString = String.Empty
                ' Starts at 1 to skip the first returned column.
                For intColLoopIndex = 1 To MyDataTable.Rows.Count - 1
                    If Not strColString = String.Empty Then strColString = strColString & ","
                    strColString = strColString & "[" & MyDataTable.Rows(intColLoopIndex)("column_name") & "]"
                Next
                strColString = "INSERT INTO CSV_Data (" & strColString & ")"
                For intDataLogLoopIndex = 0 To MyCSVLogData.Rows.Count - 1
                    Try
                        Dim blnSkipRow As Boolean = False
                        strValueString = String.Empty
                        strStep = "1"
                        For intColLoopIndex = 0 To MyCSVLogData.Columns.Count - 1
                            strStep = intColLoopIndex
                            Try
                                ' FormatData adds LogDateTime as the last column, which appends no
                                ' value. Skipping the comma for that index keeps the value list
                                ' free of a trailing comma.
                                If Not intColLoopIndex = MyCSVLogData.Columns.Count - 1 Then
                                    If Not strValueString = String.Empty Then strValueString = strValueString & ","
                                End If
                                ' LogDateTime only validates the row and sets strRowLogDatetime;
                                ' it is not inserted. As the last column, its value is the one
                                ' left in strRowLogDatetime when the row is inserted.
                                If MyCSVLogData.Columns(intColLoopIndex).ColumnName = "LogDateTime" Then
                                    ' A value in day/month/year order with a 24-hour time is
                                    ' rewritten year-first before IsDate checks it. Values in
                                    ' other formats are checked as they stand.
                                    If DateTime.TryParseExact(MyCSVLogData.Rows(intDataLogLoopIndex)(intColLoopIndex), "dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.CurrentCulture, System.Globalization.DateTimeStyles.None, MyCSVDateTime) Then
                                        strStep = strStep & "-1"
                                        MyCSVLogData.Rows(intDataLogLoopIndex)(intColLoopIndex) = MyCSVDateTime.ToString("yyyy-MM-dd HH:mm:ss")
                                    End If
                                    If Not IsDate(MyCSVLogData.Rows(intDataLogLoopIndex)(intColLoopIndex)) Then
                                        strStep = strStep & "-2-" & MyCSVLogData.Rows(intDataLogLoopIndex)(intColLoopIndex).ToString()
                                        ' An unparseable date skips the whole row: it is not
                                        ' inserted and the stored time does not move.
                                        blnSkipRow = True
                                        Exit For
                                    End If
                                    strRowLogDatetime = TranslateDateTime(ReplaceStr1(MyCSVLogData.Rows(intDataLogLoopIndex)(intColLoopIndex).ToString.Trim))
                                    strStep = strStep & "-2-1-" & strRowLogDatetime
                                ElseIf MyCSVLogData.Columns(intColLoopIndex).ColumnName = MySource_Config_DataTable.Rows(0)("DateTimeCol").ToString() Then
                                    If DateTime.TryParseExact(MyCSVLogData.Rows(intDataLogLoopIndex)(intColLoopIndex), "dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.CurrentCulture, System.Globalization.DateTimeStyles.None, MyCSVDateTime) Then
                                        strStep = strStep & "-1"
                                        MyCSVLogData.Rows(intDataLogLoopIndex)(intColLoopIndex) = MyCSVDateTime.ToString("yyyy-MM-dd HH:mm:ss")
                                    End If
                                    If Not IsDate(MyCSVLogData.Rows(intDataLogLoopIndex)(intColLoopIndex)) Then
                                        strStep = strStep & "-2-" & MyCSVLogData.Rows(intDataLogLoopIndex)(intColLoopIndex).ToString()
                                        blnSkipRow = True
                                        Exit For
                                    End If
                                    strRowLogDatetime = TranslateDateTime(ReplaceStr1(MyCSVLogData.Rows(intDataLogLoopIndex)(intColLoopIndex).ToString.Trim))
                                    strStep = strStep & "-2-1-" & strRowLogDatetime
                                    strValueString = strValueString & "'" & strRowLogDatetime & "'"
                                Else
                                    strStep = strStep & "-3-"
                                    strValueString = strValueString & "'" & ReplaceStr1(MyCSVLogData.Rows(intDataLogLoopIndex)(intColLoopIndex).ToString.Trim) & "'"
                                End If
                            Catch ex As Exception
                                ' A failing column still contributes an empty quoted value,
                                ' keeping the value count equal to the column list.
                                strValueString = strValueString & "'" & "'"
                                UpdateScheduleLog("COLUMN LOOP " & vbCrLf & strQuery & vbCrLf & ex.Message, FileName)
                            End Try
                        Next
                        If blnSkipRow Then Exit Try
                        strStep = strStep & "-4-"
                        ' A null or empty UnitId is inserted as an empty string in the first
                        ' insert column.
                        If MySource_Config_Files_DataTable.Rows(intFileIndex)("UnitId") & "" = String.Empty Then
                            strValueString = " VALUES (''," & strValueString & ")"
                        Else
                            strValueString = " VALUES ('" & MySource_Config_Files_DataTable.Rows(intFileIndex)("UnitId") & "'," & strValueString & ")"
                        End If
                        strStep = strStep & "-5-"
                        strQuery = strColString & strValueString
                        strStep = strStep & "-6-"
                        ' A failed insert ends the file's import, so the stored time stays below the
                        ' row and the next run tries it again. The stored time is the newest row
                        ' inserted.
                        If InsertSQLRecordQuery(strQuery, strSQlConnectionString, False) = 0 Then Exit For
                        ' Taking the larger value keeps the newest time even when rows in a file
                        ' are out of order.
                        If strRowLogDatetime > strLastLogDatetime Then strLastLogDatetime = strRowLogDatetime
                    Catch ex As Exception
                        ' Logs the step marker and query; the row is skipped and the loop moves
                        ' on.
                        UpdateScheduleLog("DATA LOG LOOP " & strStep & vbCrLf & strQuery & vbCrLf & ex.Message, FileName)
                    End Try
                Next
                ' Written once per file, even when nothing was inserted, in which case the stored
                ' time is unchanged.
                strQuery = "Update Source_Config_Files SET LastDataLogDateTime='" & strLastLogDatetime & "' WHERE SourceFileId=" & MySource_Config_Files_DataTable.Rows(intFileIndex)("SourceFileId")
                UpdateSQLLiteTabelQuery(strQuery, strConfigDBName, False)
                ' Keeps the in-memory row equal to the value just stored.
                MySource_Config_Files_DataTable.Rows(intFileIndex)("LastDataLogDateTime") = strLastLogDatetime
            Next
            ' Disposes the last file's tables once the folder is finished.
            If Not MyDataTable Is Nothing Then MyDataTable.Dispose()
            If Not MyCSVLogData Is Nothing Then MyCSVLogData.Dispose()
            If Not MyCSVDataTable Is Nothing Then MyCSVDataTable.Dispose()
        Next
        End
    End Sub
    ''' <summary>
    ''' Lists the FTP directory, then downloads each listed entry into localPath. A failed listing
    ''' logs and returns without downloading. A failed entry is logged, and the loop continues with
    ''' the next one.
    ''' </summary>
    Private Sub DownloadFtpDirectory(url As String, credentials As System.Net.NetworkCredential, localPath As String)
        Dim request As System.Net.FtpWebRequest = DirectCast(Net.WebRequest.Create(url), System.Net.FtpWebRequest)
        request.Method = System.Net.WebRequestMethods.Ftp.ListDirectoryDetails
        request.Credentials = credentials
        Dim response As System.Net.FtpWebResponse = Nothing
        Dim responseStream As System.IO.Stream = Nothing
        Dim fileStream As System.IO.Stream = Nothing
        Dim tokens As String()
        Dim buffer As Byte()
        Dim read As Integer
        Dim ftpFilePath As String
        Dim name As String
        Dim lines As New List(Of String)
        Dim listReader As System.IO.StreamReader
        Try
            ' The whole listing is read into memory before any download starts, so the listing
            ' connection is closed first.
            response = DirectCast(request.GetResponse(), System.Net.FtpWebResponse)
            responseStream = response.GetResponseStream()
            listReader = New System.IO.StreamReader(responseStream)
            While Not listReader.EndOfStream
                ftpFilePath = listReader.ReadLine()
                lines.Add(ftpFilePath)
            End While
        Catch ex As Exception
            If Not response Is Nothing Then response.Dispose()
            WriteErrorLogFile("Connecting " & vbCrLf & ex.Message)
            Return
        End Try
        If Not response Is Nothing Then response.Dispose()
        If Not responseStream Is Nothing Then responseStream.Dispose()
        If Not request Is Nothing Then request.Abort()
        For Each line As String In lines
            Try
                ' Capping the split at 9 keeps spaces inside the name, which is the ninth token of
                ' a Unix-style detail line. For example, "perm 1 o g size mon day time my
                ' file.csv" gives tokens(8) = "my file.csv". Lines with fewer tokens throw and are
                ' logged.
                tokens = line.Split(New Char() {" "c}, 9, StringSplitOptions.RemoveEmptyEntries)
                name = tokens(8)
                ' The trailing separator stops a sibling folder from matching the prefix. For
                ' example, CSV_FILE\12\ does not prefix CSV_FILE\123\x.
                Dim basePath As String = IO.Path.GetFullPath(localPath).TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
                ' A listed name that resolves outside localPath, such as one containing "..", is
                ' rejected before any request is made.
                Dim targetPath As String = IO.Path.GetFullPath(IO.Path.Combine(localPath, name))
                If Not targetPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) Then
                    Throw New IO.IOException("Invalid file name in listing: " & name)
                End If
                ' When the URL already names this file, it is used unchanged. Otherwise the name
                ' is appended, which needs the URL to end with "/".
                If url.EndsWith("/" & name) Then
                    request = DirectCast(Net.WebRequest.Create(url), System.Net.FtpWebRequest)
                Else
                    request = DirectCast(Net.WebRequest.Create(url & name), System.Net.FtpWebRequest)
                End If
                request.Method = System.Net.WebRequestMethods.Ftp.DownloadFile
                request.Credentials = credentials
                response = DirectCast(request.GetResponse(), System.Net.FtpWebResponse)
                responseStream = response.GetResponseStream()
                Dim fileReader As New System.IO.StreamReader(responseStream)
                fileStream = IO.File.Create(targetPath)
                ' VB array bounds are inclusive, so this buffer holds 32769 bytes.
                buffer = New Byte(32768) {}
                Do
                    ' Copies until Read returns 0, the end of the download stream.
                    read = responseStream.Read(buffer, 0, buffer.Length)
                    If read > 0 Then
                        fileStream.Write(buffer, 0, read)
                    End If
                Loop While read > 0
            Catch ex As Exception
                WriteErrorLogFile("Downloading " & vbCrLf & ex.Message)
            End Try
            ' Closes this entry's file and stream before the next entry reuses the variables.
            If Not fileStream Is Nothing Then fileStream.Dispose()
            If Not responseStream Is Nothing Then responseStream.Dispose()
            If Not request Is Nothing Then request.Abort()
        Next
    End Sub

    ''' <summary>
    ''' Returns a copy of the CSV table with a LogDateTime text column added last. Its value is the
    ''' first space-separated part of column 0 joined with the time part of column 1. If column 1
    ''' has a space, its second part is used, otherwise the whole value. For example, "A B" and "C
    ''' D" give "A D", and "A B" and "C" give "A C". The result passes through TranslateDateTime. On
    ''' error it logs and returns what it has, or Nothing if the copy failed.
    ''' </summary>
    Private Function FormatData(ByVal dt As DataTable) As DataTable
        Dim objClonedDataTable As DataTable = Nothing
        Dim objRow As DataRow = Nothing
        Try
            objClonedDataTable = dt.Copy()
            If Not objClonedDataTable Is Nothing Then
                ' Added after all CSV columns, so it is the last column the insert loop relies on.
                objClonedDataTable.Columns.Add("LogDateTime", GetType(String))
                objClonedDataTable.AcceptChanges()
                For Each objRow In objClonedDataTable.Rows
                    If Split(objRow(objClonedDataTable.Columns.Item(1).ColumnName), " ").Length > 1 Then
                        objRow("LogDateTime") = TranslateDateTime(Split(objRow(objClonedDataTable.Columns.Item(0).ColumnName), " ")(0) & " " & Split(objRow(objClonedDataTable.Columns.Item(1).ColumnName), " ")(1))
                    Else
                        objRow("LogDateTime") = TranslateDateTime(Split(objRow(objClonedDataTable.Columns.Item(0).ColumnName), " ")(0) & " " & Split(objRow(objClonedDataTable.Columns.Item(1).ColumnName), " ")(0))
                    End If
                Next
                objClonedDataTable.AcceptChanges()
            End If
        Catch ex As Exception
            UpdateScheduleLog("FORMAT CSV DATA " & ex.Message, FileName)
        End Try
        Return objClonedDataTable
    End Function


End Class
