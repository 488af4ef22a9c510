Imports System.IO
Imports GarviVio
Imports ReportDesigner5

Partial Module Program
    Sub Main(ByVal args() As String)
        ' A fresh folder per run: the GUID in "N" format is 32 hex digits with no hyphens, so runs
        ' do not share a folder; it is not removed afterwards.
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), "examples-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(strFolder)
        ' The first argument picks the example; with none, the empty string falls to the usage
        ' line. Only the designer example reads a second argument, as a printer name.
        Select Case If(args.Length > 0, args(0), "")
            Case "historian" : Historian(strFolder)
            Case "dranolor" : DranoLorExample(strFolder)
            Case "torrenia" : TorreNiaExample()
            Case "designer" : Designer(strFolder, If(args.Length > 1, args(1), String.Empty))
            Case Else : Console.WriteLine("usage: Examples.exe historian|dranolor|torrenia|designer [printer]")
        End Select
    End Sub

    Private Sub Print(ByVal strTitle As String, ByVal dtTable As DataTable)
        Console.WriteLine(strTitle)
        For Each dr As DataRow In dtTable.Rows
            ' Date values go through TranslateDateTime, every other value through ToString, so
            ' DBNull prints as empty text.
            Console.WriteLine("  " & String.Join(" | ", dr.ItemArray.Select(Function(v) If(TypeOf v Is Date, TranslateDateTime(v), v.ToString))))
        Next
    End Sub

    ''' <summary>
    ''' Two tags in an archive file, listed, read raw and sampled every minute.
    ''' </summary>
    Private Sub Historian(ByVal strFolder As String)
        ' ArchiveFolder is pointed at the run folder before PLANT.csv is written there, one tag,
        ' time and value per line.
        Proficy.Historian.UserAPI.IHUAPI.ArchiveFolder = strFolder
        File.WriteAllLines(Path.Combine(strFolder, "PLANT.csv"), {"TT101,2026-12-14 10:00:00,20", "TT101,2026-12-14 10:03:00,23", "PT101,2026-12-14 10:00:00,1.5", "PT101,2026-12-14 10:02:00,1.7"})
        Dim objHistorian As New clsPROFICY_HISTORIAN_API
        Print("PopulateTags:", objHistorian.PopulateTags("PLANT", "", "", False))
        Dim dtTags As New DataTable
        dtTags.Columns.Add("TagPath", GetType(String))
        dtTags.Columns.Add("TagConfigId", GetType(Long))
        dtTags.Rows.Add("TT101", 1)
        dtTags.Rows.Add("PT101", 2)
        ' The handle from connecting to PLANT is passed to both reads below.
        Dim intHandle As Integer = objHistorian.ConnectPROFICY_HISTORIANServer("PLANT", "", "", False)
        ' The window's ends are the CSV's first and last times taken as UTC and converted to local
        ' time before TranslateDateTime formats them.
        Dim strFrom As String = TranslateDateTime(DateTime.SpecifyKind(#12/14/2026 10:00:00 AM#, DateTimeKind.Utc).ToLocalTime)
        Dim strTo As String = TranslateDateTime(DateTime.SpecifyKind(#12/14/2026 10:03:00 AM#, DateTimeKind.Utc).ToLocalTime)
        Print("ReadTagValue R (TagConfigId, LogDateTime, Value, Quality):", objHistorian.ReadTagValue(dtTags, strFrom, strTo, 0, intHandle, "R", Nothing, False))
        Print("ReadTagValue S, 60 s (TagConfigId, LogDateTime, Value, percent good):", objHistorian.ReadTagValue(dtTags, strFrom, strTo, 60, intHandle, "S", Nothing, False))
        ' Disconnects from PLANT once both reads are done.
        objHistorian.DisConnectPROFICY_HISTORIANServer("PLANT", False)
    End Sub
End Module
