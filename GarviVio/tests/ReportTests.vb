Imports System.IO
Imports GarviVio
Imports Proficy.Historian.UserAPI
Imports Xunit

''' <summary>
''' A report with a page header (company and report name), a data-log table of two historian
''' tags, a summary table and a footer with the page number, generated for 10:00 to 12:00.
''' </summary>
Public Class ReportTests
    ''' <summary>
    ''' Builds one report end to end: a fresh database, the historian archive in the same folder,
    ''' the report rows, and the shared tables that the report builder reads.
    ''' </summary>
    Public Sub New()
        CreateConfigDatabase()
        ' The archive is written into the database folder, so each test has its own HIST1.csv.
        IHUAPI.ArchiveFolder = strDBPath
        ' The archive covers 120 minutes from 10:00 local time with one sample per tag every 2
        ' minutes, which is 61 samples per tag.
        WriteArchive(strDBPath, New Date(2026, 12, 14, 10, 0, 0), 120)
        UpdateSQLLiteTabelQuery(DailyLogReport(), strConfigDBName, False)
        ' The builder reads these shared tables rather than the database, so they must be loaded
        ' after the inserts and reloaded whenever rows change, as later tests do.
        Reports_DT = GetSQLiteDataTable("SELECT * FROM Reports", strConfigDBName, False)
        Reports_Tables_DT = GetSQLiteDataTable("SELECT * FROM Reports_Tables", strConfigDBName, False)
        Reports_Tables_Cells_DT = GetSQLiteDataTable("SELECT * FROM Reports_Tables_Cells", strConfigDBName, False)
        Reports_Tables_Cells_Controls_DT = GetSQLiteDataTable("SELECT * FROM Reports_Tables_Cells_Controls", strConfigDBName, False)
        Reports_Tables_Cells_Controls_Tags_DT = GetSQLiteDataTable("SELECT * FROM Reports_Tables_Cells_Controls_Tags", strConfigDBName, False)
        Reports_Tables_Cells_Controls_Graph_DT = GetSQLiteDataTable("SELECT * FROM Reports_Tables_Cells_Controls_Tags_Graph", strConfigDBName, False)
        ' Joins each report tag to its control, cell, table, tag configuration and source, so a
        ' single row carries both the tag path and the source server to read from.
        Reports_Tag_DataTable = GetSQLiteDataTable("SELECT RTCCT.TagConfigId, TagPath, SC.*, RT.* FROM Reports_Tables_Cells_Controls_Tags RTCCT
            INNER JOIN Reports_Tables_Cells_Controls RTCC ON RTCCT.ControlId = RTCC.ControlId INNER JOIN Reports_Tables_Cells RTC ON RTCC.CellId = RTC.CellId
            INNER JOIN Reports_Tables RT ON RTC.TableId = RT.TableId INNER JOIN Tag_Configuration TC ON RTCCT.TagConfigId = TC.TagConfigId
            INNER JOIN Source_Config SC ON SC.SourceId = TC.SourceId", strConfigDBName, False)
        ' Clears any setup table that another test left in this shared field.
        ApplicationSetup_DT = Nothing
        CreateReportFormDataTable()
        ' The builder takes the time window and the report name from the first row of the form
        ' table.
        ReportFormDataTable.Rows.Add()
        ReportFormDataTable.Rows(0)("FromDateTime") = "2026-12-14 10:00:00"
        ReportFormDataTable.Rows(0)("ToDateTime") = "2026-12-14 12:00:00"
        ReportFormDataTable.Rows(0)("ReportName") = "Daily Log"
        ReportFormDataTable.Rows(0)("UnitId") = String.Empty
        ReportFormDataTable.Rows(0)("Sub_UnitId") = String.Empty
        ' A 60-second log interval over the two-hour window gives 121 log times, counting both
        ' ends.
        intLogInterval = 60
    End Sub

    Private Shared Function PdfText(ByVal strFile As String, Optional ByVal strMode As String = "-layout") As String()
        ' Runs the external pdftotext tool; the trailing "-" sends its text to standard output,
        ' which is read here.
        Dim objStart As New ProcessStartInfo("pdftotext", strMode & " """ & strFile & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using objProcess As Process = Process.Start(objStart)
            ' pdftotext ends each page with a form feed, so splitting on it gives one string per
            ' page plus a trailing empty piece.
            Return objProcess.StandardOutput.ReadToEnd.Split(ChrW(12))
        End Using
    End Function

    <Fact>
    Public Sub EveryPageHasTheHeaderFooterPageCountAndUnlicensedWatermark()
        ' The NL license makes the builder draw the watermark on every page.
        strApplicationLicense = "NL"
        Dim objReport As New clsCreateReport
        objReport.CreateReport(1, "R", Nothing)
        ' Empty pieces, such as the one after the last form feed, are dropped before pages are
        ' counted.
        Dim strPages() As String = PdfText(pdfPath).Where(Function(p) p.Trim <> String.Empty).ToArray
        ' The data table must run over more than one page for the per-page header and footer
        ' checks to mean anything.
        Assert.True(strPages.Length > 1)
        ' The rotated watermark comes out letter by letter, in drawing order.
        Dim strRawPages() As String = PdfText(pdfPath, "-raw")
        For intPage As Integer = 0 To strPages.Length - 1
            Assert.Contains("Acme Plant", strPages(intPage))
            Assert.Contains("Daily Log", strPages(intPage))
            ' The footer shows the page number and the total, such as Page 2 of 3, and layout mode
            ' can put a varying amount of whitespace between them.
            Assert.Matches("Page " & (intPage + 1) & " of\s+" & strPages.Length, strPages(intPage))
            ' Whitespace is removed because the rotated letters come out separated from each
            ' other.
            Assert.Contains("DEMOAPPPLICATION", Text.RegularExpressions.Regex.Replace(strRawPages(intPage), "\s", ""))
        Next
        Dim strAll As String = String.Join(vbLf, strPages)
        Assert.Contains("2026-12-14 10:00:00", strAll)
        Assert.Contains("2026-12-14 12:00:00", strAll)
        ' There is no sample at 10:01, so TT101 shows 20.1, halfway between 20 at 10:00 and 20.2
        ' at 10:02; PT101 stays at 1.5.
        Assert.Matches("2026-12-14 10:01:00\s+20\.1\s+1\.5", strAll)
        ' Min, max and average of TT101 over the window: 20 at 10:00, 32 at 12:00 (20 + 120 ×
        ' 0.1), and 26 as the mean of the evenly rising values.
        Assert.Matches("20\.00\s+32\.00\s+26\.00", strAll)
        strApplicationLicense = String.Empty
        ' With the license cleared, the regenerated file carries no watermark.
        objReport.CreateReport(1, "R", Nothing)
        Assert.DoesNotContain("DEMO", String.Join(vbLf, PdfText(pdfPath)))
    End Sub

    ''' <summary>
    ''' The top and bottom of a word's first place in the PDF (points from the page's top).
    ''' </summary>
    Private Shared Function WordTopBottom(ByVal strBoxes As String, ByVal strWord As String) As Double()
        ' Matches a word entry in the -bbox HTML and captures its yMin and yMax; Match returns the
        ' first occurrence only.
        Dim objMatch = Text.RegularExpressions.Regex.Match(strBoxes, "yMin=""([\d.]+)"" xMax=""[\d.]+"" yMax=""([\d.]+)"">" & strWord & "<")
        Assert.True(objMatch.Success, strWord)
        ' The invariant culture makes the decimal point parse the same under any machine locale.
        Return {Double.Parse(objMatch.Groups(1).Value, Globalization.CultureInfo.InvariantCulture), Double.Parse(objMatch.Groups(2).Value, Globalization.CultureInfo.InvariantCulture)}
    End Function

    <Fact>
    Public Sub APanelWithoutCellsAndATallerFooterTableLeaveTheOtherTablesInPlace()
        ' Adds a left header panel with no cells, a right header panel with one cell, and a
        ' three-row footer table whose TableSrNo of 0 puts it before the page-number footer.
        UpdateSQLLiteTabelQuery("INSERT INTO Reports_Tables (TableId, ReportId, ReportSection, TableSrNo, TableType, TableWidth) VALUES (5, 1, 'PHL', 1, 'STD', 20), (6, 1, 'PHR', 1, 'STD', 20), (7, 1, 'PF', 0, 'STD', 100);
INSERT INTO Reports_Tables_Cells (CellId, ReportId, TableId, RowNo, ColumnNo, CellWidth) VALUES (20, 1, 6, 0, 0, 1), (21, 1, 7, 0, 0, 1), (22, 1, 7, 1, 0, 1), (23, 1, 7, 2, 0, 1);
INSERT INTO Reports_Tables_Cells_Controls (ControlId, ReportId, CellId, ControlType, ControlText, ControlFonts, ControlColor) VALUES
 (20, 1, 20, 380, 'RightPanel', 'Arial, 9pt', 'Black'), (21, 1, 21, 380, 'FootA', 'Arial, 9pt', 'Black'), (22, 1, 22, 380, 'FootB', 'Arial, 9pt', 'Black'), (23, 1, 23, 380, 'FootC', 'Arial, 9pt', 'Black');", strConfigDBName, False)
        ' The shared tables are reloaded so the builder sees the rows just inserted.
        Reports_Tables_DT = GetSQLiteDataTable("SELECT * FROM Reports_Tables", strConfigDBName, False)
        Reports_Tables_Cells_DT = GetSQLiteDataTable("SELECT * FROM Reports_Tables_Cells", strConfigDBName, False)
        Reports_Tables_Cells_Controls_DT = GetSQLiteDataTable("SELECT * FROM Reports_Tables_Cells_Controls", strConfigDBName, False)
        Call New clsCreateReport().CreateReport(1, "R", Nothing)
        Dim strBoxes As String = PdfText(pdfPath, "-bbox")(0)
        ' The right panel's text must be drawn even though the panel beside it is empty;
        ' WordTopBottom fails the test if the word is missing.
        WordTopBottom(strBoxes, "RightPanel")
        ' The earlier footer table, three rows high, ends above the last one, which holds the page number.
        Assert.True(WordTopBottom(strBoxes, "FootC")(1) <= WordTopBottom(strBoxes, "Page")(0))
    End Sub

    <Fact>
    Public Sub TagValuesComeOneRowPerLogTimeHoldingTheLastValue()
        ' A 90-second interval over two hours gives 7200 / 90 = 80 steps, which is 81 log times
        ' counting both ends.
        intLogInterval = 90
        ' Table 2 is the data-log table; its columns are the log time plus one column per tag id,
        ' written in brackets.
        Dim dtData As DataTable = New clsCreateReport().TableDataTable(2, "DAT")
        Assert.Equal({"LogDateTime", "[1]", "[2]"}, dtData.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal(81, dtData.Rows.Count)
        Assert.Equal("2026-12-14 10:01:30", dtData.Rows(1)("LogDateTime"))
        ' 10:01:30 lies three quarters of the way from 20 at 10:00 to 20.2 at 10:02, giving 20.15.
        Assert.Equal("20.15", dtData.Rows(1)("[1]"))
        ' A table type other than DAT gives no rows.
        Assert.Equal(0, New clsCreateReport().TableDataTable(2, "Formula").Rows.Count)
    End Sub

    <Fact>
    Public Sub AReportWhoseOutputIsNotPdfIsAWorkbook()
        ' Changing the loaded row is enough, without touching the database, because the builder
        ' reads the shared table.
        Reports_DT.Rows(0)("ReportOutput") = "XLSX"
        Call New clsCreateReport_1_1().CreateReport(1, "R", Nothing, True)
        ' The workbook is written to pdfPath even though the output format is not PDF.
        Using objStream As New FileStream(pdfPath, FileMode.Open), objWorkbook As New ClosedXML.Excel.XLWorkbook(objStream)
            Dim objSheet = objWorkbook.Worksheet(1)
            Assert.Equal("Time", objSheet.Cell(1, 1).GetString)
            ' Row 2 is the first log row, and column 3 holds PT101.
            Assert.Equal("1.5", objSheet.Cell(2, 3).GetString)
            Assert.Equal(124, objSheet.LastRowUsed.RowNumber)
        End Using
    End Sub

    <Fact>
    Public Sub SummariesOverTheTagValues()
        Dim dblValues As New List(Of Double) From {20, 30, 25}
        Assert.Equal("20.00", clsiTextSharpClass.Summary(Control_Type.Summary_Min, dblValues))
        Assert.Equal("30.00", clsiTextSharpClass.Summary(Control_Type.Summary_Max, dblValues))
        Assert.Equal("25.00", clsiTextSharpClass.Summary(Control_Type.Summary_Avg, dblValues))
        Assert.Equal("75.00", clsiTextSharpClass.Summary(Control_Type.Summary_Sum, dblValues))
        ' When all values are equal, the MKT is that same value.
        Assert.Equal("25.00", clsiTextSharpClass.Summary(Control_Type.Summary_MKT, New List(Of Double) From {25, 25}))
        ' MKT weights higher values more heavily, so for 20 and 30 it comes out above the plain
        ' mean of 25.
        Assert.Equal("26.26", clsiTextSharpClass.Summary(Control_Type.Summary_MKT, New List(Of Double) From {20, 30}))
        ' An empty list gives empty text.
        Assert.Equal(String.Empty, clsiTextSharpClass.Summary(Control_Type.Summary_Avg, New List(Of Double)))
    End Sub
End Class
