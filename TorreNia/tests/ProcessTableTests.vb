Imports System.IO
Imports Xunit

Partial Public Class ReportTableTests
    ''' <summary>
    ''' A valve process (Proc 1, interval 5), a phase change P1 to P2 at 8 s, a communication
    ''' failure from 10 s restored at 12 s, and a timer process (Proc 0) from 13 s until Proc is 1.
    ''' </summary>
    <Fact>
    Public Sub ProcessesPhaseChangesAndCommunicationFailuresAreTaken()
        Dim dtLog As DataTable = LogTable({"Proc", "Phase", "Comm"}, "0|P1|0", "0|P1|0", "1|P1|0", "1|P1|0", "1|P1|0", "1|P1|0", "1|P1|0", "1|P1|0", "1|P2|0", "1|P2|0",
                                          "1|P2|1", "1|P2|1", "1|P2|0", "0|P2|0", "0|P2|0", "0|P2|0", "1|P2|0", "1|P2|0", "1|P2|0")
        Dim dtProcess As DataTable = TorreNia.GetProcessTable(dtLog, "Proc,5|Phase,-1,1|Comm", 60)
        Assert.Equal({"2:1|P1|0", "7:1|P1|0", "8:1|P2|0", "9:1|P2|0", "10:1|P2|1", "12:1|P2|0", "13:0|P2|0", "16:1|P2|0"}, Rows(dtProcess))
        Assert.Equal({"LogDateTime", "[Proc]", "[Phase]", "[Comm]"}, dtProcess.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        ' A communication failure with no process change ahead takes its turn by time after the
        ' phase change and the regular rows: Phase B from 25 s, Comm 1 from 40 to 42 s.
        dtLog = LogTable({"Proc", "Phase", "Comm"}, Enumerable.Range(0, 61).Select(Function(s) "1|" & If(s < 25, "A", "B") & "|" & If(s >= 40 AndAlso s <= 42, "1", "0")).ToArray)
        Assert.Equal({"10", "20", "24", "25", "26", "36", "40", "43", "53"}, Rows(TorreNia.GetProcessTable(dtLog, "Proc,3|Phase,-1,1|Comm", 10)).Select(Function(r) r.Split(":"c)(0)))
    End Sub

    <Fact>
    Public Sub AMalformedParameterOrMissingColumnGivesAnEmptyTableAndALoggedMessage()
        Dim dtLog As DataTable = LogTable({"Proc", "Phase", "Comm"}, "0|P1|0", "1|P1|0")
        Dim strLog As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Log", "ErrorLog.xml")
        Assert.Empty(Rows(TorreNia.GetProcessTable(dtLog.Copy, "Proc,5|Phase,-1|Comm", 60)))
        Assert.Contains("Custom Parameter Input Not Proper", File.ReadAllText(strLog))
        Assert.Empty(Rows(TorreNia.GetProcessTable(dtLog.Copy, "Valve,5|Phase,-1,1|Comm", 60)))
        Assert.Contains("Process Change Column Not Found In Source Table", File.ReadAllText(strLog))
        Assert.Empty(Rows(TorreNia.GetProcessTable(dtLog.Copy, "Proc,5|Step,-1,1|Comm", 60)))
        Assert.Contains("Phase Name Column Not Found In Source Table", File.ReadAllText(strLog))
    End Sub

    ''' <summary>
    ''' "Mode@1#10,2#0@0,9": state 1 sampled every 10 s, state 2 at every row, other states (5) by
    ''' their first row, states 0 and 9 dropped.
    ''' </summary>
    <Fact>
    Public Sub PositiveStatesAreSampledAtTheirIntervalAndOtherStatesByTheirFirstRow()
        Dim strStates As String = "0111111111111111111111111155222919"
        Dim dtLog As DataTable = LogTable({"Mode"}, strStates.Select(Function(c) c.ToString).ToArray)
        Assert.Equal({"1:1", "11:1", "21:1", "26:5", "28:2", "29:2", "30:2"}, Rows(TorreNia.GetRMGProcessTable(dtLog, "Mode@1#10,2#0@0,9", 60)))
        Assert.Empty(Rows(TorreNia.GetRMGProcessTable(LogTable({"Mode"}, "0", "9"), "Mode@1#10,2#0@0,9", 60)))
        ' State 2 right after state 1 is sampled at its own interval, not state 1's.
        dtLog = LogTable({"Mode"}, "011111111222255922222".Select(Function(c) c.ToString).ToArray)
        Assert.Equal({"1:1", "4:1", "7:1", "9:2", "10:2", "11:2", "12:2", "13:5", "16:2", "17:2", "18:2", "19:2", "20:2"}, Rows(TorreNia.GetRMGProcessTable(dtLog, "Mode@1#3,2#0@0,9", 60)))
    End Sub

    ''' <summary>
    ''' Readings of tags 1 to 4 (1 and 2 alarms, 3 and 4 events) and of tag 5, their companion, all
    ''' configured for unit 3 of report 8.
    ''' </summary>
    Private Shared Function AlarmEventTable(ByVal strCustom As String) As String()
        Dim dtValues As New DataTable
        dtValues.Columns.Add("TagConfigId", GetType(Long))
        dtValues.Columns.Add("LogDateTime", GetType(DateTime))
        dtValues.Columns.Add("Value", GetType(String))
        dtValues.Columns.Add("Quality", GetType(String))
        Dim dtStart As New DateTime(2026, 12, 14, 10, 0, 0)
        For Each objRow In {({1, 0, "HH", "OPCGood"}), ({5, 0, "42", "OPCGood"}), ({2, 1, "LL", "OPCBad"}), ({1, 2, "H", "OPCGood"}), ({2, 3, "L", "OPCGood"}), ({5, 3, "40", "OPCGood"}),
                            ({3, 4, "1", "OPCGood"}), ({3, 5, "0", "OPCGood"}), ({4, 6, "7", "OPCGood"}), ({5, 6, "39", "OPCGood"})}
            dtValues.Rows.Add(objRow(0), dtStart.AddSeconds(objRow(1)), objRow(2), objRow(3))
        Next
        Dim dtControl As New DataTable
        dtControl.Columns.Add("UnitId", GetType(Long))
        dtControl.Columns.Add("TagPath", GetType(String))
        dtControl.Columns.Add("TagConfigId", GetType(Long))
        dtControl.Columns.Add("ReportId", GetType(Long))
        For Each objTag In {({1, "PLANT_A_HI"}), ({2, "PLANT_A_LO"}), ({3, "EV_START"}), ({4, "EV_STOP"}), ({5, "TT_5"})}
            dtControl.Rows.Add(3, objTag(1), objTag(0), 8)
        Next
        Dim dtForm As New DataTable
        dtForm.Columns.Add("Sub_UnitId", GetType(String))
        dtForm.Columns.Add("ReportId", GetType(String))
        dtForm.Rows.Add("3", "8")
        Return TorreNia.GetAlarmEventTable(dtValues, strCustom, dtControl, dtForm, Nothing).Rows.Cast(Of DataRow).
            Select(Function(r) CStr(CDate(r("LogDateTime")).Second & ":" & r("TagConfigId") & "=" & r("Value") & "," & r(3).ToString)).ToArray
    End Function

    <Fact>
    Public Sub GoodAlarmAndEventReadingsComeWithTheirCompanionsValue()
        Assert.Equal({"0:1=HH,42", "3:2=L,40"}, AlarmEventTable("ALARM|5"))
        Assert.Equal({"0:1=HH,42", "3:2=L,40", "4:3=1,", "6:4=7,39"}, AlarmEventTable("EVENT|5|3@0"))
        Assert.Equal({"0:1=HH,42", "3:2=L,40"}, AlarmEventTable("ALARM|6$ALARM|5"))
    End Sub
End Class
