' Reduces time-ordered log tables to the rows a report needs: rows after recipe changes, rows at
' process, phase and communication-fail transitions, rows sampled at a per-state interval, or
' good-quality alarm and event values. Except for GetAlarmEventTable, the public functions rename
' the source columns with Rename_DataTable_ColumnName so the names can be used in Select and
' DataView filter expressions, work on the renamed table, then rename the result back.
' GetProcessTable calls GetProcessRecord once per step, and GetProcessRecord hands back its chosen
' row both as a return value and through shared fields that GetProcessTable reads right after.
' Both move through the source by row index. Most failures are swallowed: the process and alarm
' functions pass exceptions back through the optional ByRef FuncEx and fall back to an empty
' clone, while GetRecipeRecords falls back to the source table.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports GarviVio.modGeneralFunctions

Public Class TorreNia
    Private Shared dt As New DataTable
    Private Shared TempDataTable As DataTable
    ''' <summary>
    ''' Shared scratch for GetRMGProcessTable: the "state#seconds" items of its spec, read by the
    ''' same index as the positive state list in strActProcess.
    ''' </summary>
    Private Shared strProcess() As String
    ''' <summary>
    ''' Comma list of positive state values, dropped straight into IN filters; cleared at the start
    ''' of each GetRMGProcessTable call because shared fields keep their values between calls.
    ''' </summary>
    Private Shared strActProcess As String = String.Empty
    ''' <summary>
    ''' States whose rows GetRMGProcessTable drops completely.
    ''' </summary>
    Private Shared strIgnoreProcess As String = String.Empty
    ''' <summary>
    ''' Filter text built by GetInputUnitwise for each candidate spec.
    ''' </summary>
    Private Shared strQuery As String = String.Empty
#Region "Modules"
    ''' <summary>
    ''' Returns, for each change of the value in strColumnName, the row found a fixed number of
    ''' seconds after the row where the change is seen. strCustPara is "seconds" or "seconds|id
    ''' list". With a list, only rows whose value is in it are kept, ordered by LogDateTime, before
    ''' scanning. Example "5|3,4": if id 3 starts at 10:00:00, the row stamped 10:00:05 is taken,
    ''' and scanning resumes after it until the value changes. Returns Nothing for a Nothing or
    ''' empty source.
    ''' </summary>
    Public Shared Function GetRecipeRecords(ByVal Sourcedt As DataTable, ByVal strColumnName As String, ByVal strCustPara As String) As DataTable
        Dim dt As DataTable = Nothing
        Try
            If Sourcedt IsNot Nothing AndAlso Sourcedt.Rows.Count > 0 Then
                Dim dr As DataRow
                Dim strCurrRecName As String = String.Empty
                Dim strRecId As String = String.Empty
                Try
                    ' Without a "|" no id filter runs and strColumnName is used exactly as passed.
                    ' With one, the round trip below leaves it in "[name]" form, which matches the
                    ' restored column names.
                    If strCustPara.Contains("|") = True Then
                        strRecId = strCustPara.Split("|")(1).Trim
                        'arrange recipe in proper process
                        Sourcedt = Rename_DataTable_ColumnName(Sourcedt, "T")
                        strColumnName = "TId_" + strColumnName.Replace("[", "").Replace("]", "") 'Add "TId_" to coulmn name 
                        ' The DataView filter and sort produce a new table, so rows outside the id
                        ' list are gone from here on and row indexes follow LogDateTime order,
                        ' which the index jumps below rely on.
                        Sourcedt = New DataView(Sourcedt, strColumnName + " IN (" + strRecId + ")", "LogDateTime", DataViewRowState.CurrentRows).ToTable
                        Sourcedt = Rename_DataTable_ColumnName(Sourcedt, "A")
                        Sourcedt.AcceptChanges()
                        strColumnName = strColumnName.Replace("TId_", "[") + "]" 'remove TId_ From the column name
                    End If
                Catch ex As Exception
                End Try
                ' The part before any "|" is the offset in seconds. A non-numeric value throws on
                ' this conversion and goes to the outer Catch.
                Dim intInterval As Integer = strCustPara.Split("|")(0)
                ' Clone copies the columns only, so dt starts empty and receives rows through
                ' ImportRow.
                dt = Sourcedt.Clone()
                For intLoop As Integer = 0 To Sourcedt.Rows.Count - 1
                    If strCurrRecName <> Sourcedt.Rows(intLoop)(strColumnName).ToString.Trim Then 'condition to identify next recipe record 
                        Dim dtEventTime As DateTime = DateAdd(DateInterval.Second, intInterval, Convert.ToDateTime(Sourcedt.Rows(intLoop)("LogDateTime"))) 'Get previous recipe end time
                        ' The target time is written into the filter as text, so only a row
                        ' stamped exactly that time matches. FirstOrDefault gives Nothing when no
                        ' row has it.
                        dr = Sourcedt.Select("LogDateTime='" & dtEventTime & "'").FirstOrDefault
                        ' When nothing matches, nothing is imported and strCurrRecName stays as it
                        ' was, so the next row triggers the same kind of lookup again.
                        If dr IsNot Nothing Then 'Add recipe end time record for current recipe only if it continues to doing next recipe 
                            dt.ImportRow(dr)
                            ' Moving the loop index onto the imported row makes the For step
                            ' resume just after it, so the rows in between are skipped.
                            intLoop = Sourcedt.Rows.IndexOf(dr)
                            strCurrRecName = Sourcedt.Rows(intLoop)(strColumnName).ToString.Trim
                        End If
                    End If
                Next
                dt.AcceptChanges()
            End If
        Catch ex As Exception
            ' Returns Sourcedt as it stands at this point, which may already be the renamed,
            ' id-filtered copy.
            dt = Sourcedt
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Builds a reduced log from change events. strColumnName is
    ''' "processCol,seconds|phaseCol,beforeSeconds,afterSeconds|commFailCol", with column names
    ''' given without brackets. GetProcessRecord picks each next row to keep. Depending on which of
    ''' its shared candidate fields is left set, this method adds companion rows around that row and
    ''' then continues from the last imported row. intLogInterval is the sampling period passed on
    ''' to GetProcessRecord.
    ''' </summary>
    Public Shared Function GetProcessTable(ByVal Sourcedt As DataTable, ByVal strColumnName As String, ByVal intLogInterval As Integer, Optional ByRef FuncEx As Exception = Nothing) As DataTable
        Dim dt As DataTable = Nothing
        Try
            If Sourcedt IsNot Nothing AndAlso Sourcedt.Rows.Count > 0 Then
                Dim dr As DataRow
                Dim strCurrProcName As String = String.Empty
                Dim lngLogInterval As Integer
                Dim strErrMsg As String = String.Empty
                Dim bIsValueValid As Boolean = True

                Try
                    Dim strColName As String = String.Empty

                    ' Exactly three "|" parts are required, holding two, three and one comma
                    ' items, for example "Valve,5|Phase,-1,1|Comm". Any other shape is logged, and
                    ' an empty clone is returned.
                    If strColumnName.Split("|").Length <> 3 Then
                        bIsValueValid = False
                    Else
                        If strColumnName.Split("|")(0).Split(",").Length <> 2 Then
                            bIsValueValid = False
                        End If
                        If strColumnName.Split("|")(1).Split(",").Length <> 3 Then
                            bIsValueValid = False
                        End If
                        If strColumnName.Split("|")(2).Split(",").Length <> 1 Then
                            bIsValueValid = False
                        End If
                    End If

                    If bIsValueValid = True Then
                        strColName = strColumnName.Split("|")(0).Split(",")(0)
                        If strColName <> String.Empty Then
                            ' Source column names carry literal square brackets, so the bracketed
                            ' form is looked up. An empty name skips its check, and only the
                            ' process and phase columns are checked.
                            If Sourcedt.Columns.Contains("[" & strColName & "]") = False Then
                                strErrMsg = "Process Change Column Not Found In Source Table"
                                bIsValueValid = False
                            End If
                        End If
                        strColName = strColumnName.Split("|")(1).Split(",")(0)
                        If strColName <> String.Empty Then
                            If Sourcedt.Columns.Contains("[" & strColName & "]") = False Then
                                strErrMsg = "Phase Name Column Not Found In Source Table"
                                bIsValueValid = False
                            End If
                        End If
                    Else
                        strErrMsg = "Custom Parameter Input Not Proper"
                    End If

                Catch ex As Exception
                    ' An exception here is stored in FuncEx but leaves bIsValueValid as it was.
                    FuncEx = ex
                Finally
                    If strErrMsg <> String.Empty Then
                        ' Writing the log in Finally means a message set before an exception is
                        ' still recorded.
                        WriteErrorLogFileXml("Report Processing", String.Empty, "Customize Business Logic", String.Empty, String.Empty, TranslateDateTime(Now), strErrMsg)
                    End If
                End Try

                If bIsValueValid = True Then
                    'arrange process in proper sequance
                    Sourcedt = Rename_DataTable_ColumnName(Sourcedt, "T")
                    dt = Sourcedt.Clone()
                    ' Example: "Valve,5|Phase,-1,1|Comm" becomes
                    ' "TId_Valve,5|TId_Phase,-1,1|TId_Comm". The column names now match the
                    ' renamed columns and the offsets stay in place.
                    strColumnName = "TId_" + strColumnName.Replace("|", "|TId_") 'Add "TId_" to coulmn name 
                    For lngLoop As Long = 0 To Sourcedt.Rows.Count - 1
                        ' lngLoop is passed twice, by value as the search start and by reference
                        ' as lngLoopIndex, so GetProcessRecord moves the loop variable onto the
                        ' row it returns.
                        dr = GetProcessRecord(Sourcedt, strColumnName, intLogInterval, lngLoop, lngLoop, FuncEx)
                        If dr IsNot Nothing Then
                            Try
                                'condition to identify if process is valve process
                                If drProcessRecord IsNot Nothing Then
                                    dt.ImportRow(dr) 'take first record of perticular process
                                    ' The dt.Rows.Count > 1 test means the first row imported
                                    ' never gets a companion. After that, a change to "1" also
                                    ' brings in the row the configured number of seconds after the
                                    ' change.
                                    If dt.Rows.Count > 1 AndAlso drProcessRecord(strColProcess) = "1" Then 'condition to identify if process is valve process
                                        ' The offset is text from the spec; GetIntervalRecord's
                                        ' Integer parameter converts it.
                                        dr = GetIntervalRecord(Sourcedt, strColumnName.Split("|")(0).Split(",")(1), Sourcedt.Rows.IndexOf(drProcessRecord))
                                        If dr IsNot Nothing Then dt.ImportRow(dr)
                                    ElseIf dt.Rows.Count > 1 AndAlso drProcessRecord(strColProcess) = "0" Then 'condition to identify if process is timer process
                                        ' Change to "0": search forward from the change row for
                                        ' the next row back at "1". If one exists, it and its
                                        ' offset row are imported and the loop moves there. If
                                        ' none exists, no later "1" remains and the scan ends.
                                        dr = Sourcedt.Select("LogDateTime>'" & Sourcedt.Rows(lngLoop)("LogDateTime") & "' AND " & strColProcess & "='1'").FirstOrDefault 'Get next timer process if exits or not in source table
                                        If dr IsNot Nothing Then 'condition to check timer process is exists or not in source table
                                            dt.ImportRow(dr)
                                            lngLoop = Sourcedt.Rows.IndexOf(dr)
                                            dr = GetIntervalRecord(Sourcedt, strColumnName.Split("|")(0).Split(",")(1), Sourcedt.Rows.IndexOf(dr))
                                            If dr IsNot Nothing Then dt.ImportRow(dr)
                                        Else
                                            Exit For
                                        End If
                                    End If
                                    'condition to identify if record is phase change record
                                ElseIf drPhaseRecord IsNot Nothing Then
                                    ' Example with phase offsets -1 and 1 and a phase change at
                                    ' 10:00:10: the rows at 10:00:09, 10:00:10 and 10:00:11 are
                                    ' imported in that order, and the loop continues after
                                    ' 10:00:11. A neighbour is skipped when no row has its exact
                                    ' time.
                                    drBeforePhaseChange = GetIntervalRecord(Sourcedt, strColumnName.Split("|")(1).Split(",")(1), Sourcedt.Rows.IndexOf(drPhaseRecord))
                                    If drBeforePhaseChange IsNot Nothing Then dt.ImportRow(drBeforePhaseChange) 'take 1 sec before record of phase change record
                                    dt.ImportRow(dr) 'take phase change record
                                    dr = GetIntervalRecord(Sourcedt, strColumnName.Split("|")(1).Split(",")(2), Sourcedt.Rows.IndexOf(drPhaseRecord))
                                    If dr IsNot Nothing Then dt.ImportRow(dr) 'take 1 sec after record of phase change record
                                    'condition to identify if record is communication fail record
                                ElseIf drCommFail IsNot Nothing Then
                                    dt.ImportRow(dr) 'take first record of perticular commfail process
                                    ' A change to "1" is followed forward to the first row back at
                                    ' "0", which is imported. With no such row the scan stops,
                                    ' since nothing later can be a restore.
                                    If drCommFail(strColCommFail) = "1" Then 'condition to identify if communication has failed
                                        dr = Sourcedt.Select("LogDateTime>'" & Sourcedt.Rows(lngLoop)("LogDateTime") & "' AND " & strColCommFail & "='0'").FirstOrDefault 'Get next communication restore record if exists in source table
                                        If dr IsNot Nothing Then 'condition to check communication restore record is exists or not in source table
                                            dt.ImportRow(dr)
                                        Else
                                            Exit For
                                        End If
                                    End If
                                Else
                                    'condition to identify not valve process
                                    dt.ImportRow(dr)
                                End If
                                ' Resuming from the last imported row matters because
                                ' GetProcessRecord uses the row before its start index as its
                                ' base, and after the For step that is this row.
                                If dr IsNot Nothing Then lngLoop = Sourcedt.Rows.IndexOf(dr)
                            Catch ex As Exception
                                FuncEx = ex
                            End Try
                        End If
                    Next
                    ' Restores the "[name]" column names before the result leaves the class.
                    dt = Rename_DataTable_ColumnName(dt, "A")
                    dt.AcceptChanges()
                End If
            End If
        Catch ex As Exception
            FuncEx = ex
        Finally
            ' Clone gives the columns without rows, and NewRow does not add the row it creates, so
            ' the fallback table has no rows.
            If dt Is Nothing Then
                dt = Sourcedt.Clone()
                dt.NewRow()
                dt.AcceptChanges()
            End If
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Scratch rows shared between methods. GetProcessRecord sets them and GetProcessTable reads
    ''' them right after each call. GetRMGProcessTable reuses drProcessRecord and
    ''' drBeforePhaseChange for its own lookups.
    ''' </summary>
    Private Shared drProcessRecord As DataRow
    Private Shared drPhaseRecord As DataRow
    Private Shared drBeforePhaseChange As DataRow
    Private Shared drCommFail As DataRow
    ''' <summary>
    ''' Column names parsed from the spec by GetProcessRecord. GetRMGProcessTable also writes
    ''' strColProcess.
    ''' </summary>
    Private Shared strColProcess As String = String.Empty
        Private Shared strColPhase As String = String.Empty
        Private Shared strColCommFail As String = String.Empty
        ''' <summary>
        ''' Chooses the next row to keep after a base row. Candidates are the first later row where
        ''' the process value differs, where the phase value differs, and where the comm-fail value
        ''' differs to a non-empty value. The earliest candidate wins, unless base time plus
        ''' intLogInterval seconds is earlier still; then the row at exactly that time is returned,
        ''' or Nothing. The winner stays in its shared field with the other two cleared, and its
        ''' index goes to lngLoopIndex.
        ''' </summary>
        Private Shared Function GetProcessRecord(ByVal Sourcedt As DataTable, ByVal strColumnName As String, ByVal intLogInterval As Integer, ByVal lngLoop As Long, ByRef lngLoopIndex As Long, Optional ByRef FuncEx As Exception = Nothing) As DataRow
            Dim dr As DataRow = Nothing
            ' The caller's For step adds one after lngLoopIndex was set to the last returned row,
            ' so subtracting one makes that row the base again. Row 0 is its own base.
            Dim lngCurrLoop As Long = IIf(lngLoop = 0, lngLoop, lngLoop - 1)
            Try
                Try
                    ' A malformed spec leaves whichever of these assignments did not run with the
                    ' previous call's value, because the fields are shared.
                    strColProcess = strColumnName.Split("|")(0).Split(",")(0)
                    strColPhase = strColumnName.Split("|")(1).Split(",")(0)
                    strColCommFail = strColumnName.Split("|")(2)
                Catch ex As Exception
                End Try
                Try
                    drProcessRecord = Sourcedt.Select("LogDateTime>'" & Sourcedt.Rows(lngCurrLoop)("LogDateTime") & "' AND " & strColProcess & "<>'" & Sourcedt.Rows(lngCurrLoop)(strColProcess) & "'").FirstOrDefault 'get process change record
                    ' On the first call only, if the first process change is to "1", the base
                    ' moves onto that change row. The phase and comm-fail searches and the
                    ' sampling time then start from there.
                    If lngLoop = 0 Then
                        If drProcessRecord(strColProcess).ToString = "1" Then
                            lngCurrLoop = Sourcedt.Rows.IndexOf(drProcessRecord)
                        End If
                    End If
                Catch ex As Exception
                End Try
                Try
                    drPhaseRecord = Sourcedt.Select("LogDateTime>'" & Sourcedt.Rows(lngCurrLoop)("LogDateTime") & "' AND " & strColPhase & "<>'" & Sourcedt.Rows(lngCurrLoop)(strColPhase) & "'").FirstOrDefault 'get phase change record
                Catch ex As Exception
                End Try
                Try
                    drCommFail = Sourcedt.Select("LogDateTime>'" & Sourcedt.Rows(lngCurrLoop)("LogDateTime") & "' AND " & strColCommFail & "<>'" & Sourcedt.Rows(lngCurrLoop)(strColCommFail) & "'").FirstOrDefault 'get commfail record
                    ' A comm-fail change to an empty value (a DBNull value also prints as empty)
                    ' is not treated as a candidate.
                    If drCommFail IsNot Nothing AndAlso drCommFail(strColCommFail).ToString = String.Empty Then
                        drCommFail = Nothing
                    End If
                Catch ex As Exception
                End Try
                ' With all three candidates present, strict < comparisons decide. On equal times,
                ' phase beats process and comm-fail beats both.
                If drProcessRecord IsNot Nothing AndAlso drPhaseRecord IsNot Nothing AndAlso drCommFail IsNot Nothing Then
                    If CDate(drProcessRecord("LogDateTime")) < CDate(drPhaseRecord("LogDateTime")) Then
                        If CDate(drProcessRecord("LogDateTime")) < CDate(drCommFail("LogDateTime")) Then
                            ' The comparison is strict, so a candidate stamped exactly at base
                            ' plus intLogInterval is returned as itself rather than looked up
                            ' again by time.
                            If DateAdd(DateInterval.Second, intLogInterval, CDate(Sourcedt.Rows(lngCurrLoop)("LogDateTime"))) < CDate(drProcessRecord("LogDateTime")) Then
                                ' The sampling row is found by exact time. If no row has that
                                ' stamp, dr stays Nothing, lngLoopIndex is left unchanged and the
                                ' caller moves on one row.
                                dr = Sourcedt.Select("LogDateTime='" & DateAdd(DateInterval.Second, intLogInterval, CDate(Sourcedt.Rows(lngCurrLoop)("LogDateTime"))) & "'").FirstOrDefault
                                drProcessRecord = Nothing
                                drPhaseRecord = Nothing
                                drCommFail = Nothing
                            Else
                                dr = drProcessRecord
                                drPhaseRecord = Nothing
                                drCommFail = Nothing
                            End If
                        Else
                            If DateAdd(DateInterval.Second, intLogInterval, CDate(Sourcedt.Rows(lngCurrLoop)("LogDateTime"))) < CDate(drCommFail("LogDateTime")) Then
                                dr = Sourcedt.Select("LogDateTime='" & DateAdd(DateInterval.Second, intLogInterval, CDate(Sourcedt.Rows(lngCurrLoop)("LogDateTime"))) & "'").FirstOrDefault
                                drCommFail = Nothing
                            Else
                                dr = drCommFail
                            End If
                            drProcessRecord = Nothing
                            drPhaseRecord = Nothing
                        End If
                    Else
                        If CDate(drPhaseRecord("LogDateTime")) < CDate(drCommFail("LogDateTime")) Then
                            If DateAdd(DateInterval.Second, intLogInterval, CDate(Sourcedt.Rows(lngCurrLoop)("LogDateTime"))) < CDate(drPhaseRecord("LogDateTime")) Then
                                dr = Sourcedt.Select("LogDateTime='" & DateAdd(DateInterval.Second, intLogInterval, CDate(Sourcedt.Rows(lngCurrLoop)("LogDateTime"))) & "'").FirstOrDefault
                                drProcessRecord = Nothing
                                drPhaseRecord = Nothing
                                drCommFail = Nothing
                            Else
                                dr = drPhaseRecord
                                drProcessRecord = Nothing
                                drCommFail = Nothing
                            End If
                        Else
                            If DateAdd(DateInterval.Second, intLogInterval, CDate(Sourcedt.Rows(lngCurrLoop)("LogDateTime"))) < CDate(drCommFail("LogDateTime")) Then
                                dr = Sourcedt.Select("LogDateTime='" & DateAdd(DateInterval.Second, intLogInterval, CDate(Sourcedt.Rows(lngCurrLoop)("LogDateTime"))) & "'").FirstOrDefault
                                drCommFail = Nothing
                            Else
                                dr = drCommFail
                            End If
                            drProcessRecord = Nothing
                            drPhaseRecord = Nothing
                        End If
                    End If
                ElseIf drProcessRecord IsNot Nothing AndAlso drPhaseRecord IsNot Nothing AndAlso drCommFail Is Nothing Then
                    If CDate(drProcessRecord("LogDateTime")) < CDate(drPhaseRecord("LogDateTime")) Then
                        If DateAdd(DateInterval.Second, intLogInterval, CDate(Sourcedt.Rows(lngCurrLoop)("LogDateTime"))) < CDate(drProcessRecord("LogDateTime")) Then
                            dr = Sourcedt.Select("LogDateTime='" & DateAdd(DateInterval.Second, intLogInterval, CDate(Sourcedt.Rows(lngCurrLoop)("LogDateTime"))) & "'").FirstOrDefault
                            drProcessRecord = Nothing
                            drPhaseRecord = Nothing
                        Else
                            dr = drProcessRecord
                            drPhaseRecord = Nothing
                        End If
                    Else
                        If DateAdd(DateInterval.Second, intLogInterval, CDate(Sourcedt.Rows(lngCurrLoop)("LogDateTime"))) < CDate(drPhaseRecord("LogDateTime")) Then
                            dr = Sourcedt.Select("LogDateTime='" & DateAdd(DateInterval.Second, intLogInterval, CDate(Sourcedt.Rows(lngCurrLoop)("LogDateTime"))) & "'").FirstOrDefault
                            drProcessRecord = Nothing
                            drPhaseRecord = Nothing
                        Else
                            dr = drPhaseRecord
                            drProcessRecord = Nothing
                        End If
                    End If
                ElseIf drProcessRecord IsNot Nothing AndAlso drPhaseRecord Is Nothing AndAlso drCommFail IsNot Nothing Then
                    If CDate(drProcessRecord("LogDateTime")) < CDate(drCommFail("LogDateTime")) Then
                        If DateAdd(DateInterval.Second, intLogInterval, CDate(Sourcedt.Rows(lngCurrLoop)("LogDateTime"))) < CDate(drProcessRecord("LogDateTime")) Then
                            dr = Sourcedt.Select("LogDateTime='" & DateAdd(DateInterval.Second, intLogInterval, CDate(Sourcedt.Rows(lngCurrLoop)("LogDateTime"))) & "'").FirstOrDefault
                            drProcessRecord = Nothing
                            drPhaseRecord = Nothing
                        Else
                            dr = drProcessRecord
                            drPhaseRecord = Nothing
                        End If
                        drCommFail = Nothing
                    Else
                        If DateAdd(DateInterval.Second, intLogInterval, CDate(Sourcedt.Rows(lngCurrLoop)("LogDateTime"))) < CDate(drCommFail("LogDateTime")) Then
                            dr = Sourcedt.Select("LogDateTime='" & DateAdd(DateInterval.Second, intLogInterval, CDate(Sourcedt.Rows(lngCurrLoop)("LogDateTime"))) & "'").FirstOrDefault
                            drCommFail = Nothing
                        Else
                            dr = drCommFail
                        End If
                        drProcessRecord = Nothing
                        drPhaseRecord = Nothing
                    End If
                Else
                    ' Reaching here with drProcessRecord set means both the phase and comm-fail
                    ' candidates are Nothing, since every other pairing with a process candidate
                    ' is handled above.
                    If drProcessRecord IsNot Nothing Then
                        If DateAdd(DateInterval.Second, intLogInterval, CDate(Sourcedt.Rows(lngCurrLoop)("LogDateTime"))) < CDate(drProcessRecord("LogDateTime")) Then
                            dr = Sourcedt.Select("LogDateTime='" & DateAdd(DateInterval.Second, intLogInterval, CDate(Sourcedt.Rows(lngCurrLoop)("LogDateTime"))) & "'").FirstOrDefault
                            drProcessRecord = Nothing
                            drPhaseRecord = Nothing
                        Else
                            dr = drProcessRecord
                            drPhaseRecord = Nothing
                        End If
                    ElseIf drPhaseRecord IsNot Nothing AndAlso (drCommFail Is Nothing OrElse CDate(drPhaseRecord("LogDateTime")) < CDate(drCommFail("LogDateTime"))) Then
                        If DateAdd(DateInterval.Second, intLogInterval, CDate(Sourcedt.Rows(lngCurrLoop)("LogDateTime"))) < CDate(drPhaseRecord("LogDateTime")) Then
                            dr = Sourcedt.Select("LogDateTime='" & DateAdd(DateInterval.Second, intLogInterval, CDate(Sourcedt.Rows(lngCurrLoop)("LogDateTime"))) & "'").FirstOrDefault
                            drProcessRecord = Nothing
                            drPhaseRecord = Nothing
                        Else
                            dr = drPhaseRecord
                            drProcessRecord = Nothing
                        End If
                        drCommFail = Nothing
                    ElseIf drCommFail IsNot Nothing Then
                        If DateAdd(DateInterval.Second, intLogInterval, CDate(Sourcedt.Rows(lngCurrLoop)("LogDateTime"))) < CDate(drCommFail("LogDateTime")) Then
                            dr = Sourcedt.Select("LogDateTime='" & DateAdd(DateInterval.Second, intLogInterval, CDate(Sourcedt.Rows(lngCurrLoop)("LogDateTime"))) & "'").FirstOrDefault
                            drCommFail = Nothing
                        Else
                            dr = drCommFail
                        End If
                        drProcessRecord = Nothing
                        drPhaseRecord = Nothing
                    Else
                        ' No candidate at all, so only the sampling row can be returned.
                        dr = Sourcedt.Select("LogDateTime='" & DateAdd(DateInterval.Second, intLogInterval, CDate(Sourcedt.Rows(lngCurrLoop)("LogDateTime"))) & "'").FirstOrDefault
                        drProcessRecord = Nothing
                        drPhaseRecord = Nothing
                    End If
                End If
                ' Writes back through the ByRef argument, which in GetProcessTable is the loop
                ' variable itself.
                If dr IsNot Nothing Then lngLoopIndex = Sourcedt.Rows.IndexOf(dr)
            Catch ex As Exception
                FuncEx = ex
            End Try
            Return dr
        End Function
    ''' <summary>
    ''' Reduces a state log using per-state sampling. strColumnName is
    ''' "stateCol@state#seconds,state#seconds@ignoredStates". Rows in listed (positive) states are
    ''' thinned to roughly one per that state's interval. A run of a state in neither list keeps
    ''' only its first row. Rows in ignored states are dropped. The intLogInterval argument is
    ''' overwritten by the per-state values.
    ''' </summary>
    Public Shared Function GetRMGProcessTable(ByVal Sourcedt As DataTable, ByVal strColumnName As String, ByVal intLogInterval As Integer, Optional ByRef FuncEx As Exception = Nothing) As DataTable
        Dim dtOut, dtActProc, dtNGActProc, dtNMActProc, dtNMActProcAfter, dtBeforePhaseChange As DataTable
        dtOut = Nothing
        dtActProc = Nothing
        dtNGActProc = Nothing
        dtNMActProc = Nothing
        dtNMActProcAfter = Nothing
        dtBeforePhaseChange = Nothing
        Dim lngLoop As Long = 0
        Dim intStateID As Integer = 0
        Try
            If Sourcedt IsNot Nothing AndAlso Sourcedt.Rows.Count > 0 Then
                'arrange process in proper sequance
                Sourcedt = Rename_DataTable_ColumnName(Sourcedt, "T")
                ' Without a "|" in the spec only the leading column name gets the prefix, which is
                ' the one used as strColProcess.
                strColumnName = "TId_" + strColumnName.Replace("|", "|TId_") 'Add "TId_" to coulmn name 
                Try
                    strActProcess = String.Empty
                    strColProcess = strColumnName.Split("@")(0)                                                             'Split Column Name.....
                    ' Example "Mode@1#30,2#60@0,9": strColProcess is "TId_Mode", strActProcess
                    ' becomes "1,2", strIgnoreProcess is "0,9".
                    For lngLoop = 0 To strColumnName.Split("@")(1).Split(",").Length - 1
                        strActProcess = strActProcess & strColumnName.Split("@")(1).Split(",")(lngLoop).Split("#")(0) & ","
                    Next
                    strActProcess = strActProcess.TrimEnd(",")
                    strIgnoreProcess = strColumnName.Split("@")(2)
                Catch ex As Exception
                End Try
                dtNMActProc = Sourcedt.Clone()                              '-----------------For Combined Process Datatable--Clone Input Source Datatable
                dtNMActProcAfter = Sourcedt.Clone()                         '-----------------For Filtered Output Datatable--Clone Input Source Datatable
                dtActProc = Sourcedt.Select(strColProcess & " IN  (" & strActProcess & ")").CopyToDataTable         '-----------------For Process State get positive process... 
                If dtActProc IsNot Nothing Then dtNMActProc = dtActProc.Copy()
                ' The negative set is every row whose state is in neither the positive nor the
                ' ignore list.
                dtNGActProc = Sourcedt.Select(strColProcess & " NOT IN  (" & strActProcess & "," & strIgnoreProcess & ")").CopyToDataTable '-----------------Ignore positive, Idle & Unknown Process and select negative process 
                If dtNGActProc IsNot Nothing Then dtNMActProc.Merge(dtNGActProc)                            '-----------------Concat Positive Process table and Negative Process Table
                ' Merging appends the negative rows after the positive ones. Sorting by
                ' LogDateTime restores a single timeline, and ToTable fixes that order so row
                ' indexes follow time.
                dtNMActProc.DefaultView.Sort = "LogDateTime ASC"                                            '-----------------After process table Concat the table and sort the table as per Log Date Time
                dtNMActProc = dtNMActProc.DefaultView.ToTable()
                Try
                    intLogInterval = 0
                    strProcess = strColumnName.Split("@")(1).Split(",")
                    For lngLoop = 0 To dtNMActProc.Rows.Count - 1
                        ' The interval is that of the row's own state. States outside the
                        ' positive list get 0.
                        Try
                            intStateID = Array.IndexOf(strActProcess.Split(","), dtNMActProc.Rows(lngLoop)(strColProcess).ToString)
                            intLogInterval = strProcess(intStateID).Split("#")(1)
                        Catch ex As Exception
                            intLogInterval = 0
                        End Try
                        ' Wrapping both sides in commas makes this a whole-value test. With
                        ' positive list "1,12", state "2" gives ",2,", which is not found in
                        ' ",1,12,".
                        If ("," & strActProcess & ",").Contains("," & dtNMActProc.Rows(lngLoop)(strColProcess).ToString & ",") Then
                            ' Sampling applies only when the state has a positive interval and the
                            ' previous row was also in a positive state. Otherwise the row is
                            ' taken as it is.
                            If lngLoop > 0 AndAlso intLogInterval > 0 AndAlso ("," & strActProcess & ",").Contains("," & dtNMActProc.Rows(lngLoop - 1)(strColProcess).ToString & ",") Then '---Check previous File state is Idle or positive State or not
                                If dtBeforePhaseChange IsNot Nothing Then dtBeforePhaseChange = Nothing
                                ' All rows of the current state, used only to confirm by timestamp
                                ' that the sampled row is still in that state.
                                dtBeforePhaseChange = dtNMActProc.Select(strColProcess & "='" & dtNMActProc.Rows(lngLoop)(strColProcess) & "'").CopyToDataTable
                                ' lngLoop - 1 is the last imported row, because the index was
                                ' moved onto it and then stepped. Example with interval 30 and
                                ' rows every 10 s in state 1 from 10:00:00: the rows kept are
                                ' 10:00:00, 10:00:30 and 10:01:00.
                                drProcessRecord = GetIntervalRecord(dtNMActProc, intLogInterval, lngLoop - 1)
                                If drProcessRecord IsNot Nothing AndAlso dtBeforePhaseChange.Select("LogDateTime='" & drProcessRecord("LogDateTime") & "'").Count = 0 Then drProcessRecord = Nothing
                                If drProcessRecord Is Nothing Then
                                    Try
                                        ' With no exact sampled row, take the next state change
                                        ' after the current row. If a row of the same state at or
                                        ' after current time plus the interval comes before that
                                        ' change, take that row instead. With no later state
                                        ' change, nothing is taken for this row.
                                        drProcessRecord = dtNMActProc.Select("LogDateTime>'" & dtNMActProc.Rows(lngLoop)("LogDateTime") & "' AND " & strColProcess & "<>'" & dtNMActProc.Rows(lngLoop)(strColProcess) & "'").FirstOrDefault 'get process change record
                                        If drProcessRecord IsNot Nothing Then
                                            drBeforePhaseChange = dtNMActProc.Select("LogDateTime>='" & DateAdd(DateInterval.Second, intLogInterval, CDate(dtNMActProc.Rows(lngLoop)("LogDateTime"))) & "' AND " & strColProcess & "='" & dtNMActProc.Rows(lngLoop)(strColProcess) & "'").FirstOrDefault 'get phase change record
                                            If drBeforePhaseChange IsNot Nothing Then
                                                If CDate(drBeforePhaseChange("LogDateTime")) < CDate(drProcessRecord("LogDateTime")) Then 'compare phase change record with next state changes.
                                                    drProcessRecord = drBeforePhaseChange
                                                    drBeforePhaseChange = Nothing
                                                End If
                                            End If
                                        End If
                                    Catch ex As Exception
                                    End Try
                                End If
                            Else
                                drProcessRecord = dtNMActProc.Rows(lngLoop) 'if state change take all record
                            End If
                        Else
                            drProcessRecord = dtNMActProc.Rows(lngLoop)
                        End If
                        If drProcessRecord IsNot Nothing Then
                            dtNMActProcAfter.ImportRow(drProcessRecord)
                            If dtNGActProc IsNot Nothing Then
                                Try
                                    ' A kept row in a negative state makes the scan jump to the
                                    ' next row with a different state. The minus one offsets the
                                    ' For step, so the rest of that run is skipped.
                                    If dtNGActProc.Select(strColProcess & "='" & drProcessRecord(strColProcess) & "'").Count > 0 Then
                                        Try
                                            drProcessRecord = dtNMActProc.Select("LogDateTime>'" & drProcessRecord("LogDateTime") & "' AND " & strColProcess & "<>'" & drProcessRecord(strColProcess) & "'").FirstOrDefault
                                            lngLoop = dtNMActProc.Rows.IndexOf(drProcessRecord) - 1
                                        Catch ex As Exception
                                        End Try
                                    Else
                                        ' A kept positive row becomes the loop position, so the
                                        ' next lookup measures its interval from it.
                                        lngLoop = dtNMActProc.Rows.IndexOf(drProcessRecord)
                                    End If
                                Catch ex As Exception
                                    lngLoop = dtNMActProc.Rows.IndexOf(drProcessRecord)
                                End Try
                            Else
                                lngLoop = dtNMActProc.Rows.IndexOf(drProcessRecord)
                            End If
                        End If
                    Next
                Catch ex As Exception
                End Try
                dtNMActProcAfter = Rename_DataTable_ColumnName(dtNMActProcAfter, "A")
                dtNMActProcAfter.AcceptChanges()
                If dtNMActProcAfter IsNot Nothing Then
                    ' A separate copy is returned because the working tables are disposed in
                    ' Finally.
                    dtOut = dtNMActProcAfter.Copy()
                    dtOut.AcceptChanges()
                End If
            End If
        Catch ex As Exception
            FuncEx = ex
        Finally
            ' Fallback is a row-less clone of Sourcedt, since NewRow does not add its row.
            If dtOut Is Nothing Then
                dtOut = Sourcedt.Clone()
                dtOut.NewRow()
                dtOut.AcceptChanges()
            End If
            If dtActProc IsNot Nothing Then dtActProc.Dispose()
            If dtNGActProc IsNot Nothing Then dtNGActProc.Dispose()
            If dtNMActProc IsNot Nothing Then dtNMActProc.Dispose()
            If dtNMActProcAfter IsNot Nothing Then dtNMActProcAfter.Dispose()
            If dtBeforePhaseChange IsNot Nothing Then dtBeforePhaseChange.Dispose()
        End Try
        Return dtOut
    End Function
    ''' <summary>
    ''' Builds a table of LogDateTime, TagConfigId, Value and one extra column named after a
    ''' reference tag id, from source rows carrying TagConfigId, Value and Quality. strColumnName is
    ''' "ALARM|refTagId" or "EVENT|refTagId|tag@value,...". Several specs joined by "$" are first
    ''' narrowed to one. Each good-quality row of the selected tags becomes an output row. Its extra
    ''' column is filled from a row of an unselected tag at the same timestamp.
    ''' </summary>
    Public Shared Function GetAlarmEventTable(ByVal Sourcedt As DataTable, ByVal strColumnName As String, ByVal dtControl As DataTable, ByVal dtReportFormDataTable As DataTable, ByVal objBackgroundWorker As System.ComponentModel.BackgroundWorker, Optional ByRef FuncEx As Exception = Nothing) As DataTable
        Dim dr As DataRow
        Dim dtStructure, dtAlarmEventtag, dtValueTable, dtAlarmEventDetailsTable As DataTable
        dtStructure = Nothing
        dtAlarmEventtag = Nothing
        dtValueTable = Nothing
        dtAlarmEventDetailsTable = Nothing
        Dim dv As DataView
        Dim intLoop As Long = 0
        Dim strAlarmsevent, strBadQuality, strTagValue As String
        strAlarmsevent = String.Empty
        strBadQuality = String.Empty
        strTagValue = String.Empty
        Dim strArrControlRequiredField() As String
        Dim dt As DataTable = Nothing
        Try
            ' Several "$"-separated specs are narrowed to the first one whose reference tag is
            ' configured for the report's unit and report.
            strArrControlRequiredField = strColumnName.Split("$")
            If strArrControlRequiredField.Length > 1 Then
                strColumnName = GetInputUnitwise(strArrControlRequiredField, dtControl, dtReportFormDataTable)
            End If
            dtStructure = New DataTable
            dtStructure.Columns.Add("LogDateTime", GetType(System.DateTime))
            dtStructure.Columns.Add("TagConfigId", GetType(String))
            dtStructure.Columns.Add("Value", GetType(String))
            ' The extra column is named with literal brackets, for example "[57]" for "ALARM|57".
            dtStructure.Columns.Add("[" & strColumnName.Split("|")(1) & "]", GetType(String))
            dtStructure.AcceptChanges()
            dtAlarmEventtag = New DataTable
            If strColumnName.Split("|")(0).ToUpper = "ALARM" Then
                ' In DataTable filter expressions only % and * are LIKE wildcards, so this matches
                ' tag paths containing the literal text "_A_". Only the first report-form row
                ' supplies the unit.
                dtAlarmEventtag = dtControl.Select("UnitId=" & Val(dtReportFormDataTable.Rows(0)("Sub_UnitId")) & " AND TagPath LIKE '%_A_%'").CopyToDataTable
            Else
                ' Any first part other than ALARM selects tags this way: the unit's tags with a
                ' non-empty TagPath, excluding the reference tag.
                dtAlarmEventtag = dtControl.Select("UnitId=" & Val(dtReportFormDataTable.Rows(0)("Sub_UnitId")) & " AND TagPath<>'' AND TagConfigId<>" & strColumnName.Split("|")(1)).CopyToDataTable
            End If
            If dtAlarmEventtag IsNot Nothing AndAlso dtAlarmEventtag.Rows.Count > 0 Then
                ' Field(Of Int64) requires TagConfigId in the control table to be a 64-bit integer
                ' column. The ids become a comma list for the IN filters.
                strAlarmsevent = String.Join(",", dtAlarmEventtag.AsEnumerable().[Select](Function(r) r.Field(Of Int64)("TagConfigId")).ToArray())
                Try
                    dtValueTable = Sourcedt.Select("TagConfigId IN (" & strAlarmsevent & ")").CopyToDataTable
                    If strColumnName.Split("|")(0).ToUpper = "EVENT" AndAlso dtValueTable IsNot Nothing AndAlso dtValueTable.Rows.Count > 0 Then
                        Try
                            strTagValue = strColumnName.Split("|")(2)
                        Catch ex As Exception
                        End Try
                        ' Reports -1 percent, then one report per tag/value pair before that pair
                        ' is handled.
                        UpdateProgressBar(-1, 100, objBackgroundWorker)
                        For intLoop = 0 To strTagValue.Split(",").Length - 1
                            UpdateProgressBar(intLoop, strTagValue.Split(",").Length, objBackgroundWorker)
                            Try
                                strBadQuality = strTagValue.Split(",")(intLoop)
                                If dtAlarmEventDetailsTable IsNot Nothing Then dtAlarmEventDetailsTable = Nothing
                                ' Each item is "tagId@value". For example, "12@0" removes every
                                ' selected row of tag 12 whose Value is "0".
                                dtAlarmEventDetailsTable = dtValueTable.Select("TagConfigId='" & strBadQuality.Split("@")(0) & "' AND Value='" & strBadQuality.Split("@")(1) & "'").CopyToDataTable
                                If dtAlarmEventDetailsTable IsNot Nothing AndAlso dtAlarmEventDetailsTable.Rows.Count > 0 Then 'Remove Tagdetails for which alarm is not configured
                                    Try
                                        For Each dtrow In dtAlarmEventDetailsTable.Rows
                                            Try
                                                ' Rows of the copied table are different objects, so
                                                ' each one is located again in dtValueTable by tag,
                                                ' time and value before removal.
                                                dtValueTable.Rows.RemoveAt(dtValueTable.Rows.IndexOf(dtValueTable.Select("TagConfigId=" & dtrow("TagConfigId") & " AND LogDateTime='" & dtrow("LogDateTime") & "' AND Value='" & dtrow("Value") & "'").FirstOrDefault))
                                            Catch ex As Exception
                                            End Try
                                        Next
                                    Catch ex As Exception
                                    End Try
                                End If
                            Catch ex As Exception
                            End Try
                        Next
                        dtValueTable.AcceptChanges()
                    End If

                    If dtValueTable IsNot Nothing AndAlso dtValueTable.Rows.Count > 0 Then
                        dv = New Data.DataView(dtValueTable)
                        dv.Sort = dtValueTable.Columns("LogDateTime").ToString()
                        dtValueTable = dv.ToTable
                    End If
                Catch ex As Exception
                End Try
                Try                                                                     'Get RFC value(GE tag) for which have not function('/') 
                    ' Rows of the tags left out of the selection, including the reference tag,
                    ' serve as a lookup by timestamp for the extra column.
                    dtAlarmEventDetailsTable = Sourcedt.Select("TagConfigId NOT IN (" & strAlarmsevent & ")").CopyToDataTable
                Catch ex As Exception
                End Try
                If dtValueTable IsNot Nothing AndAlso dtValueTable.Rows.Count > 0 Then
                    For intLoop = 0 To dtValueTable.Rows.Count - 1
                        ' Only rows whose Quality reads OPCGOOD, in any letter case, produce
                        ' output.
                        If dtValueTable.Rows(intLoop)("Quality").ToString.ToUpper = "OPCGOOD" Then
                            dr = dtStructure.NewRow()
                            dr("LogDateTime") = CDate(dtValueTable.Rows(intLoop)("LogDateTime"))
                            dr("TagConfigId") = dtValueTable.Rows(intLoop)("TagConfigId").ToString()
                            dr("Value") = dtValueTable.Rows(intLoop)("Value").ToString()
                            If dtAlarmEventDetailsTable IsNot Nothing AndAlso dtAlarmEventDetailsTable.Rows.Count > 0 Then
                                Try
                                    ' Takes the first lookup row with the same timestamp. When
                                    ' none exists, the indexing throws and the cell is left unset.
                                    dr("[" & strColumnName.Split("|")(1) & "]") = dtAlarmEventDetailsTable.Select("LogDateTime='" & CDate(dtValueTable.Rows(intLoop)("LogDateTime")) & "'").FirstOrDefault()("Value").ToString()
                                Catch ex As Exception
                                End Try
                            End If
                            dtStructure.Rows.Add(dr)
                        Else
                            Try
                                ' A row of other quality also causes the next row to be skipped
                                ' when that row is good, because the index moves here and again at
                                ' Next. For example, qualities Bad, Good, Good output only the
                                ' third row. On the last row, the lookup past the end throws and
                                ' is ignored.
                                If dtValueTable.Rows(intLoop + 1)("Quality").ToString.ToUpper = "OPCGOOD" Then
                                    intLoop = intLoop + 1
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                    Next
                    dtStructure.AcceptChanges()
                    ' A copy is returned because dtStructure is disposed in Finally.
                    dt = dtStructure.Copy()
                    dt.AcceptChanges()
                End If
            End If
        Catch ex As Exception
            FuncEx = ex
        Finally
            If dt Is Nothing Then
                ' Fallback keeps the output columns but has no rows, because NewRow does not add
                ' its row.
                dt = dtStructure.Clone()
                dt.NewRow()
                dt.AcceptChanges()
            End If
            If dtStructure IsNot Nothing Then dtStructure.Dispose()
            If dtAlarmEventtag IsNot Nothing Then dtAlarmEventtag.Dispose()
            If dtValueTable IsNot Nothing Then dtValueTable.Dispose()
            If dtAlarmEventDetailsTable IsNot Nothing Then dtAlarmEventDetailsTable.Dispose()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Returns the row stamped exactly intInterval seconds after row lngCurrRow, or before it when
    ''' the interval is negative. Returns Nothing when no row has that time. If the lookup throws,
    ''' row lngCurrRow itself is returned. Example: from a row at 10:00:10, -1 finds the 10:00:09
    ''' row.
    ''' </summary>
    Private Shared Function GetIntervalRecord(ByVal dt As DataTable, ByVal intInterval As Integer, ByVal lngCurrRow As Long) As DataRow
        Dim dr As DataRow = Nothing
        Try
            dr = dt.Select("LogDateTime='" & DateAdd(DateInterval.Second, intInterval, CDate(dt.Rows(lngCurrRow)("LogDateTime"))) & "'").FirstOrDefault 'Get record after given interval if exists in source table
        Catch ex As Exception
            dr = dt.Rows(lngCurrRow)
        End Try
        Return dr
    End Function
    ''' <summary>
    ''' Renames columns in place on the table passed in, skipping column 0, and returns a copy. "T"
    ''' turns "[Temp]" into "TId_Temp", and "A" turns it back. The prefixed bare names can be
    ''' written directly in filter expressions, where bracketed names would need escaping. Column 0
    ''' keeps its name, so LogDateTime can be used unprefixed after renaming. "A" on a name without
    ''' the prefix only appends "]".
    ''' </summary>
    Private Shared Function Rename_DataTable_ColumnName(ByVal dt As DataTable, ByVal strRenameType As String) As DataTable
        Dim dtOut As DataTable = Nothing
        Try
            If strRenameType = "T" Then
                For intClmnCount As Integer = 1 To dt.Columns.Count - 1
                    dt.Columns(intClmnCount).ColumnName = "TId_" & dt.Columns(intClmnCount).ColumnName.Replace("[", String.Empty).Replace("]", String.Empty)
                Next
            ElseIf strRenameType = "A" Then
                For intClmnCount As Integer = 1 To dt.Columns.Count - 1
                    dt.Columns(intClmnCount).ColumnName = dt.Columns(intClmnCount).ColumnName.Replace("TId_", "[") & "]"
                Next
            End If
        Catch ex As Exception
        Finally
            ' The copy is made in Finally, so it is returned even when a rename throws part way,
            ' such as on a duplicate name. Earlier columns then stay renamed.
            dtOut = dt.Copy()
        End Try
        Return dtOut
    End Function
#Region "Common Functions and Variables"

    ''' <summary>
    ''' Last percentage computed by UpdateProgressBar, shared across calls.
    ''' </summary>
    Private Shared lngProgress As Long = 0
    ''' <summary>
    ''' Does nothing without a worker. Example: record 1 of 3 gives 33.33, stored as 33. A zero
    ''' total makes the Long conversion throw, which the empty Catch absorbs, so nothing is
    ''' reported.
    ''' </summary>
    Private Shared Sub UpdateProgressBar(ByVal CurrentRecord As Long, ByVal TotalRecord As Long, ByVal objBackgroundWorker As System.ComponentModel.BackgroundWorker)
        If objBackgroundWorker Is Nothing Then Exit Sub
        Try
            'calculate progress percentage
            lngProgress = (CurrentRecord / TotalRecord) * 100
            'report progress to main thread
            objBackgroundWorker.ReportProgress(lngProgress)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Returns the first spec whose tag ids, the text after its first "|", match at least one
    ''' control row for the report's unit and report id. Returns an empty string when none match.
    ''' CopyToDataTable throws when no row matches, and the Catch turns that into moving on to the
    ''' next spec.
    ''' </summary>
    Private Shared Function GetInputUnitwise(ByVal strInputArray As String(), ByVal dtControlTag As DataTable, ByVal dtReportFormDataTable As DataTable) As String
        Dim strColumnName As String = String.Empty
        If TempDataTable IsNot Nothing Then TempDataTable = Nothing
        For intLoop As Integer = 0 To strInputArray.Length - 1
            strQuery = "UnitId=" & Val(dtReportFormDataTable.Rows(0)("Sub_UnitId")) & " AND ReportId=" & dtReportFormDataTable.Rows(0)("ReportId") & " AND TagConfigId IN (" & strInputArray(intLoop).Split("|")(1) & ")"
            Try
                TempDataTable = dtControlTag.Select(strQuery).CopyToDataTable
                If TempDataTable IsNot Nothing AndAlso TempDataTable.Rows.Count > 0 Then
                    strColumnName = strInputArray(intLoop)
                    Exit For
                End If
            Catch ex As Exception
            End Try
        Next
        If TempDataTable IsNot Nothing Then TempDataTable = Nothing
        Return strColumnName
    End Function
#End Region
#End Region
End Class
