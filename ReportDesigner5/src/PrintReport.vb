' Prints or previews a Report by flattening its sections and data into an ordered list of lines,
' then laying those lines onto pages. BeginPrint loads the data and builds the list through the
' recursive Grouping, which emits a header line, the nested lines, then the matching footer line
' for each distinct group value. It then does a dry-run layout to count pages. PrintPage draws
' from CurID onward until a line no longer fits, leaving CurID on that line so the next page
' resumes there. Copies go either on new pages or stacked down the same sheet, with page numbers
' restarting at 1 for each copy.
Imports System.Drawing.Printing
Imports System.Windows.Forms

Public Class PrintReport
    Private PrintDocument1 As PrintDocument
    Private PrintPreviewDialog1 As PrintPreviewDialogSelectPrinter
    ''' <summary>
    ''' Page total from the BeginPrint dry run, passed to PrintSection and PrintSectionH as the page
    ''' count.
    ''' </summary>
    Private Pages As Integer = 1
    ''' <summary>
    ''' Running page counter, incremented on every PrintPage pass including each stacked copy; reset
    ''' to 0 after the dry run.
    ''' </summary>
    Private page As Integer = 0
    Private _Owner As Form
    ''' <summary>
    ''' Printer page bounds captured by Print after orientation is set; the dry run takes its page
    ''' height from here.
    ''' </summary>
    Private _PageBound As Rectangle
    ''' <summary>
    ''' Index into LineList of the next line to draw; PrintPage moves it past each drawn line and
    ''' leaves it on the first line that did not fit.
    ''' </summary>
    Private CurID As Integer = 0
    Private DT As DataTable
    Private RawDT As DataTable
    ''' <summary>
    ''' Flattened report in print order: one entry per section instance, carrying the rows that
    ''' instance shows.
    ''' </summary>
    Dim LineList As New List(Of LineData)
    Private rpt As Report
    ''' <summary>
    ''' Zero-based index of the copy being printed; subtracting copy * Pages from page restarts
    ''' numbering for every copy.
    ''' </summary>
    Private copy As Integer = 0
    ''' <summary>
    ''' Both events receive the running page counter, which is not reset between copies.
    ''' </summary>
    Public Event StartPrint(ByRef g As Graphics, e As PrintPageEventArgs, page As Integer)
    Public Event EndPrint(ByRef g As Graphics, e As PrintPageEventArgs, page As Integer)

    Public Sub New(ByVal owner As IWin32Window, ByVal rptDesign As Report)
        rpt = rptDesign
        _Owner = owner
        PrintDocument1 = New PrintDocument
        PrintPreviewDialog1 = New PrintPreviewDialogSelectPrinter
        PrintPreviewDialog1.Document = PrintDocument1
        ' BeginPrint must run before PrintPage, since it builds LineList and Pages, which
        ' PrintPage relies on.
        AddHandler PrintDocument1.BeginPrint, AddressOf PrintDocument_BeginPrint
        AddHandler PrintDocument1.PrintPage, AddressOf PrintDocument_PrintPage
        AddHandler PrintDocument1.EndPrint, AddressOf PrintDocument_EndPrint
    End Sub
    ''' <summary>
    ''' Vertical offset of the current copy on the sheet; it is non-zero only while copies are
    ''' stacked on one page.
    ''' </summary>
    Private py As Integer = 0

    Public Sub Print(Optional ByVal Preview As Boolean = True, Optional ByVal printername As String = "")
        ' With no printer name, the preview dialog's SelectPrinter flag is set; otherwise the
        ' named printer is used directly.
        If printername = "" Then
            PrintPreviewDialog1.SelectPrinter = True
        Else
            PrintDocument1.PrinterSettings.PrinterName = printername
        End If

        PrintDocument1.DefaultPageSettings.Landscape = rpt.Orn
        ' Read after Landscape is set, so the bounds match the orientation used by BeginPrint's
        ' page count.
        _PageBound = PrintDocument1.DefaultPageSettings.Bounds

        ' Either path raises BeginPrint, PrintPage and EndPrint on PrintDocument1; the preview
        ' renders through the same handlers.
        If Preview = True Then
            PrintPreviewDialog1.ShowInTaskbar = False
            PrintPreviewDialog1.ShowIcon = False
            PrintPreviewDialog1.WindowState = FormWindowState.Maximized
            PrintPreviewDialog1.ShowDialog(_Owner)
        Else
            PrintDocument1.Print()
        End If

    End Sub
    ''' <summary>
    ''' Appends lines for section i and every section nested inside it, using the rows of DT.
    ''' Sections pair around the middle: group header i closes with footer MaxID - i, so with MaxID
    ''' = 6 the header at 2 pairs with 4 and the detail is 3. Recursion stops at the detail section,
    ''' which gets one line per row. Errors appear in a message box, and lines already added stay in
    ''' LineList.
    ''' </summary>
    Private Sub Grouping(i As Integer, DT As DataTable)

        Dim MaxID As Integer = rpt.sections.Count - 1
        If rpt.sections(i).SectionType = SecType.Detail Then
            Try
                Dim DT_Sort As DataTable
                If Trim(rpt.sections(i).SortOn) <> "" Then
                    Dim dv As DataView
                    dv = New DataView(DT)
                    ' DataView.Sort takes the column name followed by the SortBy enum's text as
                    ' the direction.
                    dv.Sort = rpt.sections(i).SortOn & " " & rpt.sections(i).SortBy.ToString
                    DT_Sort = dv.ToTable
                Else
                    DT_Sort = DT
                End If

                Dim dr As Integer
                For dr = 0 To DT_Sort.Rows.Count - 1
                    Dim line As New LineData(i)
                    Dim DT_Row As DataTable
                    ' Clone copies only the schema, so each detail line holds a one-row table
                    ' containing just its own row.
                    DT_Row = DT_Sort.Clone
                    DT_Row.ImportRow(DT_Sort.Rows(dr))
                    line.DT = DT_Row
                    LineList.Add(line)
                Next
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Error Rendering detail Section")
            End Try
        Else
            Try
                If Trim(rpt.sections(i).GrpOn) = "" Then
                    MessageBox.Show("Group variable is empty", "Group Error")
                Else
                    Dim dv As DataView
                    ' Sorting the copy orders the distinct values taken below, so groups come out
                    ' in SortOn order.
                    dv = New DataView(DT.Copy)
                    If rpt.sections(i).SortOn <> "" Then dv.Sort = rpt.sections(i).SortOn & " " & rpt.sections(i).SortBy.ToString
                    Dim ColName() As String = Trim(rpt.sections(i).GrpOn).Split(","c)
                    Dim GrpDT As DataTable
                    ' Distinct combinations of the group columns; each becomes one header line,
                    ' its nested lines and its footer line.
                    GrpDT = dv.ToTable(True, ColName)
                    Dim dr As Integer
                    For dr = 0 To GrpDT.Rows.Count - 1
                        dv = New DataView(DT)
                        Dim RowFilter As String = ""
                        Dim ci As Integer
                        For ci = 0 To ColName.Length - 1
                            Dim c As String = ColName(ci).ToString
                            Dim t As String = DT.Columns(c).DataType.ToString
                            ' Strips the first seven characters of the type name, so
                            ' "System.String" becomes "String", whose first two letters "st"
                            ' select the case below; "System.Int32" gives "in" and falls to Case
                            ' Else.
                            t = Replace(t, t.Substring(0, 7), "")
                            ' Conditions after the first are joined with AND; e.g. a Region of
                            ' North's and an Int32 Year of 2020 give Region='North''s' AND
                            ' Year=2020.
                            If RowFilter.Length > 2 Then RowFilter &= " AND "
                            ' A null group value matches with IS NULL, whatever the column's type.
                            Select Case If(IsDBNull(GrpDT.Rows(dr)(c)), "nu", LCase(t.Substring(0, 2)))
                                Case "nu"
                                    RowFilter &= c & " IS NULL"
                                Case "st"
                                    RowFilter &= c & "='" & GrpDT.Rows(dr)(c).ToString.Replace("'", "''") & "'"
                                Case "da"
                                    ' The filter reads dates in the invariant culture.
                                    RowFilter &= c & "=#" & CDate(GrpDT.Rows(dr)(c)).ToString("o", Globalization.CultureInfo.InvariantCulture) & "#"
                                Case Else
                                    RowFilter &= c & "=" & GrpDT.Rows(dr)(c).ToString & ""
                            End Select
                        Next
                        dv.RowFilter = RowFilter
                        Dim DT_Group As DataTable
                        DT_Group = dv.ToTable
                        Dim line As New LineData(i)
                        line.DT = DT_Group
                        LineList.Add(line)

                        ' Nested sections see only this group's rows, so inner groups and detail
                        ' lines are subsets of it.
                        Grouping(i + 1, DT_Group)

                        ' The footer mirrors the header's position, section MaxID - i, and gets
                        ' the same group rows.
                        line = New LineData(MaxID - i)
                        line.DT = DT_Group
                        LineList.Add(line)
                    Next
                End If
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Error Rendering Group Section")
            End Try
        End If
    End Sub

    Private Sub PrintDocument_BeginPrint(ByVal sender As Object, _
                                         ByVal e As PrintEventArgs)
        ' Copying leaves the report's own table untouched; Module1.GetData is used only while DT
        ' is still Nothing.
        If rpt.DataSource IsNot Nothing Then DT = rpt.DataSource.Copy
        If DT Is Nothing Then DT = Module1.GetData(rpt)

        Dim MaxID, y, MaxY, i As Integer
        MaxID = rpt.sections.Count - 1

        LineList.Clear()
        ' The list always starts with section 0 and ends with the last section, both fed the whole
        ' table; Grouping adds the middle only when there are more than three sections.
        Dim lineD As New LineData(0)
        lineD.DT = DT
        LineList.Add(lineD)
        If MaxID > 2 Then
            Grouping(2, DT)
        End If
        lineD = New LineData(MaxID)
        lineD.DT = DT
        LineList.Add(lineD)
        page = 0
        Dim CPage As Integer = 0
        ' A 1x1 bitmap supplies a Graphics for measuring auto-height sections without a printer
        ' page.
        Dim gMeasure As Graphics = Graphics.FromImage(New Bitmap(1, 1))
        gMeasure.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
' This is a dry run of the layout, with the line heights and columns PrintPage uses, to find the
' page count. A line that does not fit restarts the loop at nxtPage with CPage pointing at it.
nxtPage:
        page += 1
        Dim StartY As Integer = rpt.Margin.Top
        Dim StartX As Integer = rpt.Margin.Left
        y = _PageBound.Height
        MaxY = y - rpt.Margin.Bottom
        i = 0
        For i = 0 To MaxID
            ' Footer-type sections in the upper half take room at the top of every page, and those
            ' in the lower half at the bottom; with MaxID = 4, section 1 adds to StartY and
            ' section 3 lowers MaxY.
            If rpt.sections(i).SectionType = SecType.Footer And rpt.sections(i).IsVisible = True Then
                If i > (MaxID / 2) Then
                    MaxY -= rpt.sections(i).h
                Else
                    StartY += rpt.sections(i).h
                End If
            End If
        Next
        ' MaxID / 2 is a Double rounded on assignment (2.5 becomes 2), and layout runs only when
        ' that middle section is a Detail.
        i = MaxID / 2
        If rpt.sections(i).SectionType = SecType.Detail Then
            Dim TopY As Integer = StartY
            Dim col As Integer = 1
            For j = CPage To LineList.Count - 1
                Dim line As LineData = LineList(j)
                If rpt.sections(line.SecID).IsVisible = True Then
                    Dim TH As Integer = rpt.sections(line.SecID).h
                    ' The measured height replaces the fixed one only when both the middle section
                    ' and this line's section are auto-height.
                    If rpt.sections(i)._autoheight And rpt.sections(line.SecID)._autoheight Then TH = PrintSectionH(gMeasure, line.SecID, , , rpt, line.DT, , page, Pages, line.NullSection)
                    ' A line taller than the page's room is placed alone on its page.
                    If StartY + TH > MaxY And StartY > TopY Then
                        CPage = j
                        GoTo nxtPage
                    End If
                    ' Detail lines fill rpt.Cols columns across before StartY advances; with Cols
                    ' = 3, three detail lines share one row, which grows by the last one's height.
                    If col < rpt.Cols And rpt.sections(line.SecID).SectionType = SecType.Detail Then
                        col += 1
                    Else
                        StartY += TH
                        col = 1
                    End If
                    ' CPage tracks the next unplaced line, so a GoTo nxtPage resumes from it.
                    CPage = j + 1
                End If
            Next
        End If
        gMeasure.Dispose()
        ' Pages keeps the dry run's count; page and CurID are reset so PrintPage starts at page 1
        ' with the first line.
        Pages = page
        page = 0
        CurID = 0

    End Sub

    Private Sub PrintDocument_PrintPage(ByVal sender As Object, ByVal e As PrintPageEventArgs)
nxt:
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = Drawing.Drawing2D.SmoothingMode.AntiAlias
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
        page += 1
        RaiseEvent StartPrint(g, e, page)
        Try
            RawDT = DT
            ' Each copy gets a band rpt.h tall starting at py, plus a Sep gap after the first; h =
            ' 500, Sep = 20 and py = 500 give a band from 520 to 1020 before margins.
            Dim SY As Integer = rpt.h
            Dim StartY As Integer = py
            If StartY > 0 Then
                StartY += rpt.Sep
                SY += rpt.Sep
            End If
            StartY += rpt.Margin.Top
            Dim StartX As Integer = rpt.Margin.Left
            Dim MaxID As Integer = rpt.sections.Count - 1
            Dim MaxY As Integer = SY
            MaxY += py
            MaxY -= rpt.Margin.Bottom
            Dim i As Integer = 0
            For i = 0 To MaxID
                ' Same split as the dry run, but here the sections are drawn: bottom ones at MaxY
                ' after it is lowered, top ones at StartY before it moves down.
                If rpt.sections(i).SectionType = SecType.Footer And rpt.sections(i).IsVisible = True Then
                    If i > (MaxID / 2) Then
                        MaxY -= rpt.sections(i).h
                        ' page - copy * Pages restarts numbering per copy: with Pages = 3, copy 1
                        ' and page 5, the section prints page 2.
                        PrintSection(g, i, StartX, MaxY, rpt, GetBrush(rpt.sections(i).BC_color, New Rectangle(StartX, MaxY, rpt.w, rpt.sections(i).h)), DT, , page - copy * Pages, Pages)
                    Else
                        PrintSection(g, i, StartX, StartY, rpt, GetBrush(rpt.sections(i).BC_color, New Rectangle(StartX, StartY, rpt.w, rpt.sections(i).h)), DT, , page - copy * Pages, Pages)
                        StartY += rpt.sections(i).h
                    End If
                End If
            Next
            i = MaxID / 2
            If rpt.sections(i).SectionType = SecType.Detail Then

                ' Heights are measured for every remaining line, not just this page's, before
                ' deciding what fits.
                For j = CurID To LineList.Count - 1
                    If rpt.sections(i)._autoheight Then
                        LineList(j).h = PrintSectionH(g, LineList(j).SecID, , , rpt, LineList(j).DT, , page - copy * Pages, Pages, LineList(j).NullSection)

                    Else
                        LineList(j).h = rpt.sections(LineList(j).SecID).h
                    End If
                Next
                Dim ty As Integer = StartY
                Dim nextNewPage As Boolean = True
                Dim fill As Integer = 0
                ' Trial pass: nextNewPage ends False only if every remaining visible line fits,
                ' and fill records the first line past the middle section that was reached, where
                ' filler rows go.
                For j = CurID To LineList.Count - 1
                    Dim line As LineData = LineList(j)
                    If rpt.sections(line.SecID).IsVisible Then
                        If ty + line.h > MaxY Then
                            nextNewPage = True
                            Exit For
                        Else
                            nextNewPage = False
                        End If
                        ty += line.h
                    End If
                    If line.SecID > i And fill = 0 Then
                        fill = j
                    End If
                Next

                ' On the last page, blank detail lines (NullSection) are inserted before that
                ' trailing line until the page is full, capped at 1000; they stay in LineList.
                If rpt.sections(i).Fill_detail Then
                    Dim maxloop As Integer = 0
                    Do While nextNewPage = False And fill > 0 And rpt.sections(i).Visible And rpt.sections(i).h > 0
                        If ty + rpt.sections(i).h < MaxY And maxloop < 1000 Then
                            Dim line As New LineData(i)
                            line.h = rpt.sections(i).h
                            line.NullSection = True
                            LineList.Insert(fill, line)
                            ty += rpt.sections(i).h
                            maxloop += 1
                        Else
                            Exit Do
                        End If
                        If maxloop = 100 Then MsgBox("A script might be causing the report to run slow")
                    Loop
                End If

                ' TW totals the heights of detail lines from CurID to the end of the list, and
                ' startY0 is where the first of them begins; both go to PrintVshade.
                If rpt.sections(i).vshade Then
                    Dim ifirst As Boolean = True
                    Dim ishow As Boolean = True
                    Dim sty As Integer = StartY
                    Dim startY0 As Integer = StartY
                    Dim EndY As Integer = StartY
                    Dim TW As Integer = 0
                    For j = CurID To LineList.Count - 1
                        Dim line As LineData = LineList(j)
                        If (rpt.sections(line.SecID).SectionType = SecType.Detail) Then
                            TW += line.h
                        End If
                        If (rpt.sections(line.SecID).SectionType = SecType.Detail) And ifirst Then
                            startY0 = sty
                            ifirst = False
                            ishow = False
                        End If
                        If (rpt.sections(line.SecID).SectionType <> SecType.Detail) And ishow = False Then
                            EndY = sty
                            ishow = True
                        End If
                        sty += line.h
                    Next
                    PrintVshade(g, i, StartX, startY0, TW, rpt, 0, LineList, CurID)
                End If
                ' k counts consecutive detail lines for alternating row colours and returns to -1
                ' at any other section.
                Dim k As Integer = -1
                Dim frs As Boolean = True
                Dim col As Integer = 1
                Dim X As Integer = StartX
                Dim TopY As Integer = StartY
                For j = CurID To LineList.Count - 1
                    Dim line As LineData = LineList(j)
                    If rpt.sections(line.SecID).IsVisible Then
                        Dim TH As Integer = rpt.sections(line.SecID).h
                        If rpt.sections(line.SecID)._autoheight Then
                            TH = line.h
                        End If
                        ' CurID already points at this line, so the next page resumes with it. py
                        ' is cleared so the next page starts at the top margin. A line taller than
                        ' the page's room is printed alone on its page.
                        If StartY + TH > MaxY And StartY > TopY Then
                            e.HasMorePages = True
                            py = 0
                            RaiseEvent EndPrint(g, e, page)
                            Return
                        End If
                        If rpt.sections(line.SecID).SectionType = SecType.Detail Then
                            k += 1
                        Else
                            k = -1
                        End If
                        ' With fill on, a trailing run of sections is pushed to the bottom: StartY
                        ' becomes MaxY minus their section heights, so they end at the bottom
                        ' margin.
                        If rpt.sections(CInt(MaxID / 2)).Fill_detail Then

                            If line.SecID > (MaxID / 2) Then
                                Dim nj As Integer = j
                                StartY = MaxY
                                Do While LineList(nj).SecID > (MaxID / 2)
                                    StartY -= rpt.sections(LineList(nj).SecID).h
                                    If nj < LineList.Count - 1 Then
                                        nj = nj + 1
                                    Else
                                        Exit Do
                                    End If
                                Loop
                            End If
                        End If

                        Dim br As Brush
                        If k = -1 Then
                            br = GetBrush(rpt.sections(line.SecID).BC_color, New Rectangle(StartX, StartY, rpt.w, rpt.sections(line.SecID).h))
                        Else
                            ' A one-colour alternate brush with zero alpha turns striping off;
                            ' otherwise even k (the first detail row is 0) uses BC_color and odd k
                            ' ABC_color.
                            If rpt.sections(line.SecID).ABC_color.FillMode = OneColorFill.Fill_Mode.One_Color And rpt.sections(line.SecID).ABC_color.clor1.A = 0 Then
                                br = GetBrush(rpt.sections(line.SecID).BC_color, New Rectangle(StartX, StartY, rpt.w, rpt.sections(line.SecID).h))
                            Else
                                If k Mod 2 = 0 Then
                                    br = GetBrush(rpt.sections(line.SecID).BC_color, New Rectangle(StartX, StartY, rpt.w, rpt.sections(line.SecID).h))
                                Else
                                    br = GetBrush(rpt.sections(line.SecID).ABC_color, New Rectangle(StartX, StartY, rpt.w, rpt.sections(line.SecID).h))
                                End If
                            End If
                        End If
                        ' Zero-height sections are not drawn, yet CurID still moves past them.
                        If rpt.sections(line.SecID).h > 0 Then
                            PrintSection(g, line.SecID, StartX, StartY, rpt, br, line.DT, , page - copy * Pages, Pages, rpt.sections(line.SecID).vshade, TH, line.NullSection)
                            If col < rpt.Cols And rpt.sections(line.SecID).SectionType = SecType.Detail Then
                                StartX += rpt.w
                                col += 1
                            Else
                                StartY += TH
                                col = 1
                                StartX = X
                            End If
                        End If
                        CurID = j + 1
                    End If
                Next


            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error Rendering Report")

        End Try
        RaiseEvent EndPrint(g, e, page)
        ' A page break returns before reaching this, so copy advances only once the whole report
        ' has been drawn.
        copy += 1
        If copy < rpt.Copies Then
            ' NewPage style starts the next copy on a fresh sheet from the first line.
            If rpt.CopyStyle = Report.CopyMode.NewPage Then
                e.HasMorePages = True
                py = 0
                CurID = 0
                Return
            Else
                ' The next copy is drawn below the copies before it, rpt.Sep under the last, on the
                ' same Graphics by jumping back to nxt. This raises StartPrint again and
                ' increments page.
                py = copy * (rpt.h + rpt.Sep) - rpt.Sep
                CurID = 0
            End If
        Else
            ' Last copy: copy goes back to 0 and HasMorePages stays unset, which ends the job.
            copy = 0
            Return
        End If
        GoTo nxt
    End Sub

    Private Sub PrintDocument_EndPrint(sender As Object,
                                        ev As PrintEventArgs)
        ' Resets counters after a job; BeginPrint sets page to 0 again before the next one.
        page = 1
        CurID = 0
    End Sub

End Class
''' <summary>
''' One entry of the flattened layout: the section to draw, the rows it sees, its measured height,
''' and whether it is a blank filler row.
''' </summary>
Public Class LineData
    Public SecID As Integer
    Public DT As DataTable
    ''' <summary>
    ''' Set by PrintPage, either measured or copied from the section's fixed height.
    ''' </summary>
    Public h As Single
    Public NullSection As Boolean = False
    Sub New(ID As Integer)
        SecID = ID
        ' Starts with an empty table, so a line's DT is never Nothing before Grouping or
        ' BeginPrint assigns rows.
        DT = New DataTable()
    End Sub

End Class
