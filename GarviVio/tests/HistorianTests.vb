Imports System.IO
Imports GarviVio
Imports Proficy.Historian.UserAPI
Imports Xunit

Public Class HistorianTests
    Private ReadOnly objHistorian As New clsPROFICY_HISTORIAN_API
    ''' <summary>
    ''' Tag list passed to ReadTagValue: one row per tag, giving the path to read and the id that
    ''' appears again in each result row.
    ''' </summary>
    Private ReadOnly dtTags As New DataTable

    Public Sub New()
        ' Each test instance points the API at its own new temporary folder, where a server name
        ' is read from the CSV file of the same name.
        IHUAPI.ArchiveFolder = Path.Combine(Path.GetTempPath(), "historian-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(IHUAPI.ArchiveFolder)
        ' Each row is tag, UTC time, value and an optional quality; only the 10:03 TT101 sample
        ' carries one, 0.
        File.WriteAllLines(Path.Combine(IHUAPI.ArchiveFolder, "HIST1.csv"), {
            "TT101,2026-12-14 10:00:00,10", "TT101,2026-12-14 10:02:00,20", "TT101,2026-12-14 10:03:00,50,0",
            "PT101,2026-12-14 10:00:30,1.5", "TT101,2026-12-14 10:05:00,30"})
        dtTags.Columns.Add("TagPath", GetType(String))
        dtTags.Columns.Add("TagConfigId", GetType(Long))
        dtTags.Rows.Add("TT101", 11)
    End Sub

    ''' <summary>
    ''' The archive holds UTC times but reads take local time text, so this treats the text as UTC
    ''' and returns the matching local text.
    ''' </summary>
    Private Function Utc(ByVal strTime As String) As String
        Return TranslateDateTime(DateTime.SpecifyKind(CDate(strTime), DateTimeKind.Utc).ToLocalTime)
    End Function

    <Fact>
    Public Sub ConnectListAndReadTheArchivesTags()
        Dim dtList As DataTable = objHistorian.PopulateTags("HIST1", "", "", False)
        ' Tags come back in the order they first appear in the archive file, each listed once.
        Assert.Equal({"TT101", "PT101"}, dtList.Rows.Cast(Of DataRow).Select(Function(r) r("TagName").ToString))
        Dim intHandle As Integer = objHistorian.ConnectPROFICY_HISTORIANServer("HIST1", "", "", False)
        Assert.True(IHUAPI.ihuIsServerConnected(intHandle))
        Dim dtRaw As DataTable = objHistorian.ReadTagValue(dtTags, Utc("2026-12-14 10:00:00"), Utc("2026-12-14 10:03:00"), 0, intHandle, "R", Nothing, False)
        Assert.Equal({"10", "20", "50"}, dtRaw.Rows.Cast(Of DataRow).Select(Function(r) r("Value").ToString))
        ' In raw reads, samples with no quality column report 192, and the explicit 0 is kept.
        Assert.Equal({"192", "192", "0"}, dtRaw.Rows.Cast(Of DataRow).Select(Function(r) r("Quality").ToString))
        Assert.Equal(11L, dtRaw.Rows(0)("TagConfigId"))
        ' After the disconnect, the same handle reports that it is no longer connected.
        objHistorian.DisConnectPROFICY_HISTORIANServer("HIST1", False)
        Assert.False(IHUAPI.ihuIsServerConnected(intHandle))
    End Sub

    <Fact>
    Public Sub RawReadsTakeTheSamplesFromOneSecondBeforeTheStartToTheEnd()
        Dim intHandle As Integer = objHistorian.ConnectPROFICY_HISTORIANServer("HIST1", "", "", False)
        ' For the window 10:00:02 to 10:02:59, the 10:00:00 sample lies two seconds before the
        ' start, more than the one second allowed, so only the 10:02 sample is read.
        Dim dtRaw As DataTable = objHistorian.ReadTagValue(dtTags, Utc("2026-12-14 10:00:02"), Utc("2026-12-14 10:02:59"), 0, intHandle, "R", Nothing, False)
        Assert.Equal({"20"}, dtRaw.Rows.Cast(Of DataRow).Select(Function(r) r("Value").ToString))
    End Sub

    <Fact>
    Public Sub SampledReadsInterpolateOneValuePerInterval()
        Dim intHandle As Integer = objHistorian.ConnectPROFICY_HISTORIANServer("HIST1", "", "", False)
        ' A 60-second interval over four minutes gives five points, with both ends included.
        Dim dtSampled As DataTable = objHistorian.ReadTagValue(dtTags, Utc("2026-12-14 10:00:00"), Utc("2026-12-14 10:04:00"), 60, intHandle, "S", Nothing, False)
        Assert.Equal({Utc("2026-12-14 10:00:00"), Utc("2026-12-14 10:01:00"), Utc("2026-12-14 10:02:00"), Utc("2026-12-14 10:03:00"), Utc("2026-12-14 10:04:00")},
                     dtSampled.Rows.Cast(Of DataRow).Select(Function(r) TranslateDateTime(r("LogDateTime"))))
        ' 10:01 is halfway between 10 at 10:00 and 20 at 10:02, giving 15; 10:03 falls on the 50
        ' sample; 10:04 is halfway between 50 and 30, giving 40.
        Assert.Equal({10.0, 15.0, 20.0, 50.0, 40.0}, dtSampled.Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("Value"))))
        ' Interpolated points report 100, the point on the quality-0 sample reports 0, and 10:04,
        ' which lies between that sample and a good one, reports 50.
        Assert.Equal({"100", "100", "100", "0", "50"}, dtSampled.Rows.Cast(Of DataRow).Select(Function(r) r("Quality").ToString))
    End Sub

    <Fact>
    Public Sub AServerWithNoArchiveGivesNoConnectionAndNoRows()
        ' No archive file has this name, so the handle returned is not connected.
        Dim intHandle As Integer = objHistorian.ConnectPROFICY_HISTORIANServer("NOSUCHSERVER", "", "", False)
        Assert.False(IHUAPI.ihuIsServerConnected(intHandle))
        ' Without a connection the read gives Nothing, while tag listing gives an empty table
        ' rather than Nothing.
        Assert.Null(objHistorian.ReadTagValue(dtTags, "2026-12-14 10:00:00", "2026-12-14 10:04:00", 60, intHandle, "S", Nothing, False))
        Assert.Equal(0, objHistorian.PopulateTags("NOSUCHSERVER", "", "", False).Rows.Count)
    End Sub
End Class
