' The splash form waits for its timer to tick. For application type 0 only, it first ends other
' processes that share this process's name. It then opens the SQLite database. On success it runs
' the setup check, marks the license when more tags are configured than licensed, shows one form
' chosen by intApplicationType and hides itself; if the connection call returns any text, that
' text is shown and the program ends. ApplicationCorrection reads unit, tag and layout rows for
' one report and inserts condition rows for data columns 1 to 3, and for their header cells, once
' per unit.
Imports System.IO
Imports GarviVio.modDeclaration
Imports GarviVio.modGeneralFunctions
Imports GarviVio.modProjectFuntion
Imports GarviVio.modSQLite
Public NotInheritable Class SplashScreen
    Private Sub tmrDatabaseConnection_Tick(sender As Object, e As EventArgs) Handles tmrDatabaseConnection.Tick
        ' Disabling the timer first makes this handler run once; left enabled, the connection and
        ' form opening would repeat on every interval.
        tmrDatabaseConnection.Enabled = False

        ' Only application type 0 ends other running copies; every other type starts without
        ' touching other processes.
        If intApplicationType = 0 Then
            CheckForExistingInstance()
        End If
        ' An empty result means the connection succeeded; any other text is treated as the message
        ' shown in the Else branch.
        Dim strConnection As String = ConnectSQLiteDatbase()
        If strConnection = String.Empty Then
            CheckApplicationSetup(True)
            ' Equal counts leave strApplicationLicense unchanged; for example, 120 configured tags
            ' against 100 licensed sets it to "NL".
            If intConfiguredTagCount > intLicenseTagCount Then
                strApplicationLicense = "NL"
            End If

            ' Values 1 to 7 each pick one form, while 0 and any other value fall to
            ' Report_Builder, so type 0 both ends other copies and opens Report_Builder.
            If intApplicationType = 1 Then
                Report_Schedule.Show()
            ElseIf intApplicationType = 2 Then
                CSV_Schedular.Show()
            ElseIf intApplicationType = 3 Then
                Restore_DataBase.Show()
            ElseIf intApplicationType = 4 Then
                CSV_Schedular_Selretec.Show()
            ElseIf intApplicationType = 5 Then
                ActuateControl_Norsabex_AC002_1076.Show()
            ElseIf intApplicationType = 6 Then
                frmRecipeDataProcessing.Show()
            ElseIf intApplicationType = 7 Then
                ActuateControl_Norsabex_AC002_1080.Show()
            Else
                Report_Builder.Show()
            End If
            ' The splash form is hidden rather than closed, so it stays loaded while the chosen
            ' form runs.
            Me.Hide()
        Else
            ' After the message, End stops the whole program at once, so no form opens when the
            ' connection fails.
            MsgBox(strConnection, MsgBoxStyle.Information)
            End
        End If
    End Sub

    Private Sub SplashScreen_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' A missing image file leaves the form's current background untouched.
        If File.Exists(Application.StartupPath & "\Images\SplashScreen.jpg") Then
            Me.BackgroundImage = Image.FromFile(Application.StartupPath & "\Images\SplashScreen.jpg")
        End If

    End Sub

    ''' <summary>
    ''' Processes are matched by name only, so any process whose executable has the same name counts
    ''' as another instance.
    ''' </summary>
    Sub CheckForExistingInstance()
        ' Search for other instances of this program or service and kills them.'
        Dim objThis As Process = Process.GetCurrentProcess
        Dim objAll() As Process = Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName)

        ' A length of 1 means only the current process was found, so nothing is ended.
        If objAll.Length > 1 Then
            For Each instance As Process In objAll
                Try
                    ' The current process is in objAll too; comparing Ids keeps it alive.
                    If instance.Id <> objThis.Id Then
                        instance.Kill()
                    End If
                Catch ex As Exception
                    ' A failing Kill, such as a process that already exited, shows its message and
                    ' the loop goes on with the next process.
                    MsgBox(ex.Message, MsgBoxStyle.Information)
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Unit rows at GroupLevel 1 and all tag configuration rows are read once. Tag names built from
    ''' each unit's UnitName are then matched against them in memory with DataTable.Select.
    ''' </summary>
    Private Sub ApplicationCorrection(intReportId As Long)
        Dim strSQLQuery As String = "SELECT * FROM Units Where GroupLevel=1"
        Dim dtUnit As DataTable = GetSQLiteDataTable(strSQLQuery, strConfigDBName, True)
        Dim dtTagConfig As DataTable = GetSQLiteDataTable("SELECT * FROM Tag_Configuration", strConfigDBName, True)
        Dim dtColumnNo1 As DataTable

        ' The first query takes row 0, ColumnNo above 0, ControlType 380 controls in 'DS' sections
        ' of 'SUT' tables; the LEFT OUTER JOIN keeps controls without tag rows, whose tag columns
        ' come back null.
        strSQLQuery = "SELECT RTCCT.*,ReportSection,R.UnitId as UnitIds,RT.*,RowNo,ColumnNo FROM 
        Reports_Tables_Cells_Controls RTCC
        LEFT OUTER JOIN Reports_Tables_Cells_Controls_Tags RTCCT ON RTCC.ControlId=RTCCT.ControlId
        INNER JOIN Reports_Tables_Cells RTC ON RTC.CellId=RTCC.CellId
        INNER JOIN Reports_Tables RT ON RT.TableId=RTC.TableId
        INNER JOIN Reports R ON R.ReportId=RT.ReportId
        WHERE R.ReportId=" & intReportId
        strSQLQuery &= " AND ReportSection='DS' AND RowNo=0 AND ColumnNo > 0 ANd TableType='SUT' AND RTCC.ControlType=380 Order By ColumnNo"

        Dim dtColumnNo0 As DataTable = GetSQLiteDataTable(strSQLQuery, strConfigDBName, True)

        ' The second query uses the same joins but takes row 1 controls of ControlType 342, sorted
        ' by ColumnNo.
        strSQLQuery = "SELECT RTCCT.*,ReportSection,R.UnitId as UnitIds,RT.*,RowNo,ColumnNo FROM 
        Reports_Tables_Cells_Controls RTCC
        LEFT OUTER JOIN Reports_Tables_Cells_Controls_Tags RTCCT ON RTCC.ControlId=RTCCT.ControlId
        INNER JOIN Reports_Tables_Cells RTC ON RTC.CellId=RTCC.CellId
        INNER JOIN Reports_Tables RT ON RT.TableId=RTC.TableId
        INNER JOIN Reports R ON R.ReportId=RT.ReportId
        WHERE R.ReportId=" & intReportId
        strSQLQuery &= " AND ReportSection='DS' AND RowNo=1 ANd TableType='SUT' AND RTCC.ControlType=342"
        strSQLQuery &= "  Order By ColumnNo"

        dtColumnNo1 = GetSQLiteDataTable(strSQLQuery, strConfigDBName, True)
        ' UnitIds of the first row-1 control gives the unit list, for example "3,5" becomes
        ' {"3","5"}; with no row-1 controls, Rows(0) throws outside any Try and the exception
        ' leaves the method.
        Dim strDefaultVariables() As String = dtColumnNo1.Rows(0)("UnitIds").ToString.Split(",")

        ' "All" replaces the list with the UnitId of every GroupLevel 1 unit.
        If strDefaultVariables(0) = "All" Then
            ReDim strDefaultVariables(dtUnit.Rows.Count)
            For j As Integer = 0 To dtUnit.Rows.Count - 1
                strDefaultVariables(j) = dtUnit.Rows(j)("UnitId")
            Next
        End If

        For UnitIndex As Integer = 0 To strDefaultVariables.Length - 1
            ' A failure for one unit, such as a tag name not found, is swallowed by the outer
            ' Catch and the loop moves to the next unit; rows already inserted for that unit stay.
            Try
                Dim dtLocalUnit As DataTable = dtUnit.Select("Unitid=" & strDefaultVariables(UnitIndex)).CopyToDataTable
                Dim col1UnitCopy As DataTable
                ' Controls bound to this unit are preferred; an empty selection makes
                ' CopyToDataTable throw, and the fallback takes controls whose UnitId is null or
                ' 0.
                Try
                    col1UnitCopy = dtColumnNo1.Select("UnitId=" & strDefaultVariables(UnitIndex), "ColumnNo").CopyToDataTable
                Catch ex As Exception
                    col1UnitCopy = dtColumnNo1.Select("UnitId Is NULL Or UnitId=0", "ColumnNo").CopyToDataTable
                End Try
                Dim Index As Integer

                Dim strControlText, strControlFont, strControlColor As String
                Dim strLLTagName, strHHTagName As String
                Dim dtLLTag, dtHHTag As DataTable
                Dim dtControlTag As DataTable
                For Index = 0 To col1UnitCopy.Rows.Count - 1
                    ' Columns 1 and 2 build text, font and color conditions from templates; column
                    ' 3 builds a fixed 0, 1, 2 mapping; other columns are skipped.
                    If col1UnitCopy.Rows(Index)("ColumnNo") = 1 Or col1UnitCopy.Rows(Index)("ColumnNo") = 2 Then
                        ' Templates hold '|'-separated entries with '^'-separated parts;
                        ' {ControlId} is filled now and the tag placeholders once the tags are
                        ' found.
                        strControlText = "^ReportTag^.^{ControlId}^ ^=^ ^''^,^0^,^FieldValue^||"
                        strControlText = strControlText.Replace("{ControlId}", col1UnitCopy.Rows(Index)("ControlId"))
                        strControlFont = "|^ReportTag^.^{ControlId}^ ^<^ ^{LLTag} (DL)~{LL_TagConfigId}^,^Microsoft Sans Serif, 9.75pt, style=Bold^,^FieldValue^|^ReportTag^.^{ControlId}^ ^>^ ^{HHTag} (DL)~{HH_TagConfigId}^,^Microsoft Sans Serif, 9.75pt, style=Bold^,^FieldValue^"
                        strControlFont = strControlFont.Replace("{ControlId}", col1UnitCopy.Rows(Index)("ControlId"))
                        strControlColor = "|^ReportTag^.^{ControlId}^ ^<^ ^{LLTag} (DL)~{LL_TagConfigId}^,^Red^,^FieldValue^|^ReportTag^.^{ControlId}^ ^>^ ^{HHTag}(DL)~{HH_TagConfigId}^,^Red^,^FieldValue^"
                        strControlColor = strControlColor.Replace("{ControlId}", col1UnitCopy.Rows(Index)("ControlId"))

                        ' For a unit named U1, column 1 looks up "Cluster1.U1_RETURN_AIR_TEMP_NEW"
                        ' with limits U1_RETURN_AIR_SP_TEMP_L and _H, and column 2 looks up
                        ' "Cluster1.U1_ACTUAL_RH" with U1_RH_SPL and U1_RH_SPH.
                        If col1UnitCopy.Rows(Index)("ColumnNo") = 1 Then
                            strLLTagName = dtLocalUnit.Rows(0)("UnitName") & "_RETURN_AIR_SP_TEMP_L"
                            strHHTagName = dtLocalUnit.Rows(0)("UnitName") & "_RETURN_AIR_SP_TEMP_H"

                            ' strSQLQuery is reused here to hold a tag name; the match is exact,
                            ' including the "Cluster1." prefix, which the limit tag names do not
                            ' carry.
                            strSQLQuery = "Cluster1." & dtLocalUnit.Rows(0)("UnitName") & "_RETURN_AIR_TEMP_NEW"
                            dtControlTag = dtTagConfig.Select("TagName='" & strSQLQuery & "'").CopyToDataTable
                            strControlText = strControlText.Replace("{TagConfigId}", dtControlTag.Rows(0)("TagConfigId"))
                        ElseIf col1UnitCopy.Rows(Index)("ColumnNo") & "" = 2 Then
                            strLLTagName = dtLocalUnit.Rows(0)("UnitName") & "_RH_SPL"
                            strHHTagName = dtLocalUnit.Rows(0)("UnitName") & "_RH_SPH"
                            strSQLQuery = "Cluster1." & dtLocalUnit.Rows(0)("UnitName") & "_ACTUAL_RH"
                            dtControlTag = dtTagConfig.Select("TagName='" & strSQLQuery & "'").CopyToDataTable
                            strControlText = strControlText.Replace("{TagConfigId}", dtControlTag.Rows(0)("TagConfigId"))
                        End If
                        ' A missing limit tag makes CopyToDataTable throw, which ends this unit's
                        ' pass in the outer Catch.
                        dtLLTag = dtTagConfig.Select("TagName='" & strLLTagName & "'").CopyToDataTable
                        dtHHTag = dtTagConfig.Select("TagName='" & strHHTagName & "'").CopyToDataTable
                        strControlFont = strControlFont.Replace("{LLTag}", dtLLTag.Rows(0)("TagName")).Replace("{LL_TagConfigId}", dtLLTag.Rows(0)("TagConfigId"))
                        strControlColor = strControlColor.Replace("{LLTag}", dtLLTag.Rows(0)("TagName")).Replace("{LL_TagConfigId}", dtLLTag.Rows(0)("TagConfigId"))

                        strControlFont = strControlFont.Replace("{HHTag}", dtHHTag.Rows(0)("TagName")).Replace("{HH_TagConfigId}", dtHHTag.Rows(0)("TagConfigId"))
                        strControlColor = strControlColor.Replace("{HHTag}", dtHHTag.Rows(0)("TagName")).Replace("{HH_TagConfigId}", dtHHTag.Rows(0)("TagConfigId"))

                    ElseIf col1UnitCopy.Rows(Index)("ColumnNo") = 3 Then
                        strControlText = "^ReportTag^.^{ControlId}^ ^=^ ^0^,^OFF^,^FieldValue^|^ReportTag^.^{ControlId}^ ^=^ ^1^,^ON^,^FieldValue^|^ReportTag^.^{ControlId}^ ^=^ ^2^,^NO COMM^,^FieldValue^"
                        strControlText = strControlText.Replace("{ControlId}", col1UnitCopy.Rows(Index)("ControlId"))
                        strSQLQuery = "Cluster1." & dtLocalUnit.Rows(0)("UnitName") & "_ONOFF_STS"
                        dtControlTag = dtTagConfig.Select("TagName='" & strSQLQuery & "'").CopyToDataTable
                        strControlText = strControlText.Replace("{TagConfigId}", dtControlTag.Rows(0)("TagConfigId"))
                        strControlFont = "||"
                        strControlColor = "^ReportTag^.^{ControlId}^ ^=^ ^0^,^Red^,^FieldValue^|^ReportTag^.^{ControlId}^ ^=^ ^1^,^Green^,^FieldValue^|^ReportTag^.^{ControlId}^ ^=^ ^2^,^Black^,^FieldValue^"
                        strControlColor = strControlColor.Replace("{ControlId}", col1UnitCopy.Rows(Index)("ControlId"))

                    Else
                        ' Other columns have no rules.
                        Continue For
                    End If
                    ' Rows are inserted only for controls whose UnitId is 0 or empty; unit-bound
                    ' controls are left as they are.
                    If Val(col1UnitCopy.Rows(Index)("UnitId") & "") <> 0 Then Continue For
                    ' Values are positional: ControlText '', ControlColor 'Black', ControlFonts,
                    ' ControlVisibility '1', TagType 'N', then the TagConfigId from dtControlTag,
                    ' so the list must stay aligned with the column list.
                    strSQLQuery = "INSERT INTO Reports_Tables_Cells_Controls_Tags (ControlId,ReportId,UnitId,ControlText,ControlColor,ControlFonts,
                        ControlVisibility,TagType,TagConfigId,ControlFormat,
                        ReplaceTextCondition,ReplaceFontCondition,ReplaceColorCondition,CreatedBy,ModifedBy)"
                    strSQLQuery &= "VALUES ("
                    strSQLQuery &= col1UnitCopy.Rows(Index)("ControlId")
                    strSQLQuery &= "," & intReportId
                    ' UnitId comes from the unit list, not from the control, whose UnitId is 0 or
                    ' empty here.
                    strSQLQuery &= "," & strDefaultVariables(UnitIndex)
                    strSQLQuery &= ",''"
                    strSQLQuery &= ",'Black'"
                    strSQLQuery &= ",'Arial, 9.75pt'"
                    strSQLQuery &= ",'1'"
                    strSQLQuery &= ",'N'"
                    strSQLQuery &= ",'" & dtControlTag.Rows(0)("TagConfigId") & "'"
                    ' This value lands in ControlFormat: '0' for column 3 and '1' for columns 1
                    ' and 2.
                    If col1UnitCopy.Rows(Index)("ColumnNo") = 3 Then
                        strSQLQuery &= ",'0'"
                    Else
                        strSQLQuery &= ",'1'"
                    End If
                    strSQLQuery &= ",'" & ReplaceStr1(strControlText) & "'"
                    strSQLQuery &= ",'" & ReplaceStr1(strControlFont) & "'"
                    strSQLQuery &= ",'" & ReplaceStr1(strControlColor) & "'"
                    strSQLQuery &= ",'admin','admin')"
                    InsertSQLLiteRecordQuery(strSQLQuery, strConfigDBName, True)

                Next
                ' The row-1 copy is disposed before the variable is reused for the header
                ' controls.
                If col1UnitCopy Is Nothing = False Then col1UnitCopy.Dispose() : col1UnitCopy = Nothing

                Try
                    ' Header controls bound to this unit are preferred; if none match, the whole
                    ' header table is used unfiltered.
                    col1UnitCopy = dtColumnNo0.Select("UnitId=" & strDefaultVariables(UnitIndex), "ColumnNo").CopyToDataTable
                Catch ex As Exception
                    Try
                        col1UnitCopy = dtColumnNo0
                    Catch ex1 As Exception
                    End Try
                End Try
                ' Rows are sorted by ColumnNo in both cases, so reaching column 3 ends the header
                ' pass with Exit For.
                For Index = 0 To col1UnitCopy.Rows.Count - 1
                    If col1UnitCopy.Rows(Index)("ColumnNo") = 1 Then
                        strLLTagName = dtLocalUnit.Rows(0)("UnitName") & "_RETURN_AIR_SP_TEMP_L"
                        strHHTagName = dtLocalUnit.Rows(0)("UnitName") & "_RETURN_AIR_SP_TEMP_H"
                        ' The literal spans two source lines, so the stored header text holds a
                        ' line break between the label and the range.
                        strControlText = "Temperature
({LL_TagConfigId} - {HH_TagConfigId}  °C)"
                    ElseIf col1UnitCopy.Rows(Index)("ColumnNo") = 2 Then
                        strLLTagName = dtLocalUnit.Rows(0)("UnitName") & "_RH_SPL"
                        strHHTagName = dtLocalUnit.Rows(0)("UnitName") & "_RH_SPH"
                        strControlText = "Relative Humidity
({LL_TagConfigId} - {HH_TagConfigId} %)"

                    ElseIf col1UnitCopy.Rows(Index)("ColumnNo") = 3 Then
                        Exit For
                    End If
                    dtLLTag = dtTagConfig.Select("TagName='" & strLLTagName & "'").CopyToDataTable
                    dtHHTag = dtTagConfig.Select("TagName='" & strHHTagName & "'").CopyToDataTable
                    ' The Replace targets "LL_TagConfigId" without braces, so the braces stay
                    ' around the ids; with ids 12 and 15 the second line becomes "({12} - {15}
                    ' °C)".
                    strControlText = strControlText.Replace("LL_TagConfigId", dtLLTag.Rows(0)("TagconfigId")).Replace("HH_TagConfigId", dtHHTag.Rows(0)("TagConfigId"))

                    ' Header rows carry only text, color, font and an empty ControlFormat, and
                    ' unlike the data pass they are inserted without checking the control's
                    ' UnitId.
                    strSQLQuery = "INSERT INTO Reports_Tables_Cells_Controls_Tags (ControlId,ReportId,UnitId,ControlText,ControlColor,ControlFonts,
                        ControlFormat,CreatedBy,ModifedBy)"
                    strSQLQuery &= "VALUES ("
                    strSQLQuery &= col1UnitCopy.Rows(Index)("ControlId")
                    strSQLQuery &= "," & intReportId
                    strSQLQuery &= "," & strDefaultVariables(UnitIndex)
                    strSQLQuery &= ",'" & ReplaceStr1(strControlText) & "'"
                    strSQLQuery &= ",'Black'"
                    strSQLQuery &= ",'Arial, 9.75pt, style=Bold'"
                    strSQLQuery &= ",''"
                    strSQLQuery &= ",'admin','admin')"
                    InsertSQLLiteRecordQuery(strSQLQuery, strConfigDBName, True)
                Next


            Catch ex As Exception
            End Try
        Next
    End Sub
End Class
