Imports System.Drawing.Printing
Imports System.Reflection
Imports Xunit

''' <summary>
''' PrintReport over a grouped design, printed through a preview controller (a CUPS printer must
''' be installed), its lines and page count read back from the instance.
''' </summary>
Public Class PrintReportTests
    ''' <summary>
    ''' Page numbers passed to StartPrint and EndPrint, appended by every Render call on this
    ''' instance; tests that render more than once clear them before the render they check.
    ''' </summary>
    Private ReadOnly intStarts As New List(Of Integer)
    Private ReadOnly intEnds As New List(Of Integer)

    ''' <summary>
    ''' Report header, page header, group header on Area, detail sorted by Tag (white, then
    ''' AliceBlue every second row), group footer, page footer, report footer; 12 rows in 3 areas.
    ''' </summary>
    Private Shared Function Design(Optional ByVal intRows As Integer = 12) As Report
        Dim dtData As New DataTable
        dtData.Columns.Add("Area", GetType(String))
        dtData.Columns.Add("Tag", GetType(String))
        dtData.Columns.Add("Value", GetType(Double))
        For intRow As Integer = 1 To intRows
            ' Row n goes to area n Mod 3 and gets tag TAG(100 - n): row 1 is Boiler TAG99, row 3
            ' Utilities TAG97, row 12 Utilities TAG88, so sorting on Tag reverses the input order
            ' within each area.
            dtData.Rows.Add({"Utilities", "Boiler", "Packing"}(intRow Mod 3), "TAG" & (100 - intRow).ToString("00"), intRow)
        Next
        Dim objReport As New Report With {.DataSource = dtData, .h = 1000, .w = 700}
        ' The seven sections are indexed 0 to 6 in this order, and those indexes appear as the
        ' SecID values that Lines prints.
        For Each objSection In {New Section With {.h = 30}, New Section With {.SectionType = SecType.Footer, .h = 40},
                                New Section With {.GrpOn = "Area", .SortOn = "Area", .h = 25},
                                New Section With {.SectionType = SecType.Detail, .SortOn = "Tag", .h = 20, .BC_color = New OneColorFill With {.clor1 = Color.White}, .ABC_color = New OneColorFill With {.clor1 = Color.AliceBlue}},
                                New Section With {.h = 10}, New Section With {.SectionType = SecType.Footer, .h = 40}, New Section With {.h = 30}}
            objReport.sections.Add(objSection)
        Next
        Return objReport
    End Function

    Private Shared Function Field(Of T)(ByVal objPrint As PrintReport, ByVal strName As String) As T
        ' Reads a private instance field by name; GetField returns Nothing for an unknown name, so
        ' a misspelt name fails with a NullReferenceException.
        Return CType(GetType(PrintReport).GetField(strName, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(objPrint), T)
    End Function

    ''' <summary>
    ''' Prints the design as Print(False) does, into page images.
    ''' </summary>
    Private Function Render(ByVal objReport As Report, ByRef objPrint As PrintReport) As PreviewPageInfo()
        ' objPrint is ByRef so the caller can read the instance's private fields after printing.
        objPrint = New PrintReport(Nothing, objReport)
        AddHandler objPrint.StartPrint, Sub(ByRef g As Graphics, e As PrintPageEventArgs, intPage As Integer) intStarts.Add(intPage)
        AddHandler objPrint.EndPrint, Sub(ByRef g As Graphics, e As PrintPageEventArgs, intPage As Integer) intEnds.Add(intPage)
        Dim objController As New PreviewPrintController
        ' A PreviewPrintController on the private PrintDocument1 turns each printed page into an
        ' image instead of sending it to a printer.
        Field(Of PrintDocument)(objPrint, "PrintDocument1").PrintController = objController
        objPrint.Print(False)
        Return objController.GetPreviewPageInfo
    End Function

    Private Shared Function Lines(ByVal objPrint As PrintReport) As String()
        ' Each line becomes its SecID, then "-" for a NullSection line, or ":" and the Tag when it
        ' holds one row, else its row count: a group header over 4 rows gives "2:4", a detail row
        ' "3:TAG90".
        Return Field(Of List(Of LineData))(objPrint, "LineList").Select(Function(l) CStr(l.SecID & If(l.NullSection, "-", ":" & If(l.DT.Rows.Count = 1, l.DT.Rows(0)(1), l.DT.Rows.Count)))).ToArray
    End Function

    Private Shared Function PngBytes(ByVal objPage As PreviewPageInfo) As Byte()
        Using objStream As New IO.MemoryStream
            objPage.Image.Save(objStream, Imaging.ImageFormat.Png)
            Return objStream.ToArray
        End Using
    End Function

    <Fact>
    Public Sub AGroupedReportPrintsItsGroupsInOrderWithAlternatingDetailRows()
        Dim objPrint As PrintReport = Nothing
        Dim objPages() As PreviewPageInfo = Render(Design(), objPrint)
        ' 12 rows split 4 per area; within Boiler (rows 1, 4, 7, 10) the tags TAG99, TAG96, TAG93,
        ' TAG90 come out sorted ascending.
        Assert.Equal({"0:12", "2:4", "3:TAG90", "3:TAG93", "3:TAG96", "3:TAG99", "4:4", "2:4", "3:TAG89", "3:TAG92", "3:TAG95", "3:TAG98", "4:4",
                      "2:4", "3:TAG88", "3:TAG91", "3:TAG94", "3:TAG97", "4:4", "6:12"}, Lines(objPrint))
        Assert.Equal({"Boiler", "Packing", "Utilities"}, Field(Of List(Of LineData))(objPrint, "LineList").Where(Function(l) l.SecID = 2).Select(Function(l) l.DT.Rows(0)("Area").ToString))
        Assert.Single(objPages)
        Assert.Equal({1}, intStarts)
        Assert.Equal({1}, intEnds)
        Dim bmpPage As Bitmap = CType(objPages(0).Image, Bitmap)
        Dim objColors As New HashSet(Of Integer)
        ' Every second pixel down the middle column is sampled, which is enough to land inside a
        ' 20 px detail band.
        For intY As Integer = 0 To bmpPage.Height - 1 Step 2
            objColors.Add(bmpPage.GetPixel(bmpPage.Width \ 2, intY).ToArgb)
        Next
        Assert.Contains(Color.AliceBlue.ToArgb, objColors)
        ' Printing the same instance again appends a second 1, so page numbering starts over on
        ' each print.
        objPrint.Print(False)
        Assert.Equal({1, 1}, intStarts)
    End Sub

    <Fact>
    Public Sub GroupsOnDatesAndEmptyValuesKeepTheirRows()
        Dim objReport As Report = Design(6)
        objReport.DataSource.Columns.Add("Day", GetType(Date))
        For intRow As Integer = 0 To 5
            ' Even row indexes get the 5th and odd ones the 6th, so the two rows of each area fall
            ' on different days.
            objReport.DataSource.Rows(intRow)("Day") = New Date(2026, 12, 5 + intRow Mod 2)
        Next
        ' Row 0, a Boiler row, loses its Area, so one group key holds a null value.
        objReport.DataSource.Rows(0)("Area") = DBNull.Value
        objReport.sections(2).GrpOn = "Area,Day"
        Dim objCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' The culture is pinned for the render and put back in Finally, so later tests on this
        ' thread see the old one.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Try
            Dim objPrint As PrintReport = Nothing
            Render(objReport, objPrint)
            Assert.Equal(6, Lines(objPrint).Count(Function(l) l.StartsWith("3:")))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = objCulture
        End Try
    End Sub

    <Fact>
    Public Sub PagesHoldWhatFitsBetweenTheHeaderAndFooterOfEveryPage()
        Dim objPrint As PrintReport = Nothing
        Dim objPages() As PreviewPageInfo = Render(Design(120), objPrint)
        Dim intPageHeight As Integer = Field(Of Rectangle)(objPrint, "_PageBound").Height
        Dim objReport As Report = Field(Of Report)(objPrint, "rpt")
        ' A page holds lines between the top margin plus page header and the bottom margin plus
        ' page footer: 30 + 3 * (25 + 40 * 20 + 10) + 30 = 2565 of them for 120 rows in 3 groups.
        Dim intRoom As Integer = intPageHeight - objReport.Margin.Top - objReport.Margin.Bottom - 80
        ' One page of slack is allowed over the ceiling of content height by room: for a room of
        ' 900, 2565 gives 3 or 4 pages.
        Assert.InRange(objPages.Length, CInt(Math.Ceiling(2565 / intRoom)), CInt(Math.Ceiling(2565 / intRoom)) + 1)
        Assert.Equal(objPages.Length, Field(Of Integer)(objPrint, "Pages"))
        ' StartPrint and EndPrint come on every page.
        Assert.Equal(Enumerable.Range(1, objPages.Length), intStarts)
        Assert.Equal(Enumerable.Range(1, objPages.Length), intEnds)
        ' Rows measured taller than their band, on a report as high as the page, and a band
        ' taller than the page, which stands alone on its page.
        Dim objTall As Report = Design(60)
        objTall.h = intPageHeight
        For Each drRow As DataRow In objTall.DataSource.Rows
            drRow("Tag") &= String.Concat(Enumerable.Repeat(" measured", 30))
        Next
        objTall.sections(3)._autoheight = True
        ' The page count from the images must match Pages even when row heights come from
        ' measuring rather than the band height.
        Assert.Equal(Render(objTall, objPrint).Length, Field(Of Integer)(objPrint, "Pages"))
        objTall = Design(2)
        objTall.sections(3).h = 2000
        ' Rendering runs on a task bounded to 30 s, so a band that never fits makes Wait return
        ' False and the test fail instead of hanging.
        Dim objRender As Task(Of Integer) = Task.Run(Function() Render(objTall, objPrint).Length)
        Assert.True(objRender.Wait(30000))
        Assert.Equal(5, objRender.Result)
        Assert.Equal(5, Field(Of Integer)(objPrint, "Pages"))
    End Sub

    <Fact>
    Public Sub FillDetailAddsBlankRowsUntilTheFootersSitAtThePageBottom()
        Dim objReport As Report = Design()
        objReport.sections(3).Fill_detail = True
        Dim objPrint As PrintReport = Nothing
        Render(objReport, objPrint)
        Dim strLines() As String = Lines(objPrint)
        ' Fill_detail pads with NullSection detail lines, printed as "3-", and more than ten of
        ' them are expected.
        Assert.True(strLines.Count(Function(l) l = "3-") > 10)
        ' The last padding line sits right before the final group footer and the report footer, so
        ' the padding follows the last group's rows.
        Assert.Equal("3-", strLines(strLines.Length - 3))
        Assert.Equal({"4:4", "6:12"}, strLines.Skip(strLines.Length - 2))
    End Sub

    <Fact>
    Public Sub ColumnsShareALineAndCopiesFollowOnNewPagesOrStacked()
        Dim objReport As Report = Design(120)
        Dim objPrint As PrintReport = Nothing
        Dim intOnePage As Integer = Render(objReport, objPrint).Length
        objReport.Cols = 2
        intEnds.Clear()
        Dim intColumnPages As Integer = Render(objReport, objPrint).Length
        Assert.True(intColumnPages < intOnePage)
        Assert.Equal(intColumnPages, Field(Of Integer)(objPrint, "Pages"))
        objReport = Design()
        objReport.Copies = 2
        intStarts.Clear()
        Dim objCopies() As PreviewPageInfo = Render(objReport, objPrint)
        Assert.Equal(2, objCopies.Length)
        ' StartPrint gets 1 and 2, one call per copy.
        Assert.Equal({1, 2}, intStarts)
        ' Both copies read "Page 1 of 1" on their page bands, so their pages are drawn alike.
        Assert.Equal(PngBytes(objCopies(0)), PngBytes(objCopies(1)))
        objReport.CopyStyle = Report.CopyMode.SamePage
        ' With SamePage and a 580-high report both copies land on one sheet, and StartPrint still
        ' fires once per copy.
        objReport.h = 580
        intStarts.Clear()
        Assert.Single(Render(objReport, objPrint))
        Assert.Equal({1, 2}, intStarts)
        ' A third stacked copy goes below the second.
        objReport = Design(3)
        objReport.CopyStyle = Report.CopyMode.SamePage
        objReport.Copies = 3
        objReport.h = 385
        Dim bmpStacked As Bitmap = CType(Render(objReport, objPrint).Single.Image, Bitmap)
        ' Three 385-high copies put the third at 770, so y from 810 to 1109 lies inside it; every
        ' second column there is checked for an opaque pixel darker than half brightness.
        Assert.Contains(Enumerable.Range(2 * 385 + 40, 300), Function(y) Enumerable.Range(0, bmpStacked.Width \ 2).Any(Function(x) bmpStacked.GetPixel(2 * x, y).A > 128 AndAlso bmpStacked.GetPixel(2 * x, y).GetBrightness < 0.5))
    End Sub
End Class
