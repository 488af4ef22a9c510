Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing

''' <summary>
''' A report design: its bands in print order and the page layout PrintReport reads. The bands run
''' report header, page header, group headers, the detail band in the middle, then the group
''' footers, page footer and report footer, so group header i pairs with footer Count - 1 - i.
''' </summary>
Public Class Report
    Public Enum CopyMode
        NewPage
        SamePage
    End Enum

    Public sections As New List(Of Section)
    ''' <summary>
    ''' True prints landscape.
    ''' </summary>
    Public Orn As Boolean
    Public Margin As New Margins(40, 40, 40, 40)
    ''' <summary>
    ''' The height of one copy of the report on the page.
    ''' </summary>
    Public h As Integer = 1100
    ''' <summary>
    ''' The width of a detail column; Cols columns stand side by side.
    ''' </summary>
    Public w As Integer = 750
    ''' <summary>
    ''' The gap above a copy stacked under another on the same page.
    ''' </summary>
    Public Sep As Integer
    Public Cols As Integer = 1
    Public Copies As Integer = 1
    Public CopyStyle As CopyMode = CopyMode.NewPage
    Public DataSource As DataTable
End Class

''' <summary>
''' Detail is the band printed once per row; Footer bands are printed on every page, at the top in
''' the upper half of the list and at the bottom in the lower half; Group bands print once per
''' group (or, at the ends of the list, once per report).
''' </summary>
Public Enum SecType
    Group
    Detail
    Footer
End Enum

Public Enum SortDirection
    ASC
    DESC
End Enum

Public Class Section
    Public SectionType As SecType = SecType.Group
    Public SortOn As String = ""
    Public SortBy As SortDirection = SortDirection.ASC
    ''' <summary>
    ''' The group's columns, comma-separated.
    ''' </summary>
    Public GrpOn As String = ""
    Public IsVisible As Boolean = True
    Public Visible As Boolean = True
    Public h As Integer = 20
    Public BC_color As New OneColorFill
    ''' <summary>
    ''' The fill of every second detail row.
    ''' </summary>
    Public ABC_color As New OneColorFill
    Public _autoheight As Boolean
    ''' <summary>
    ''' Fills the rest of the last page's detail block with blank detail rows.
    ''' </summary>
    Public Fill_detail As Boolean
    ''' <summary>
    ''' Shades every second column of the detail block.
    ''' </summary>
    Public vshade As Boolean
End Class

Public Class OneColorFill
    Public Enum Fill_Mode
        One_Color
        Two_Color
    End Enum

    Public FillMode As Fill_Mode = Fill_Mode.One_Color
    Public clor1 As Color = Color.Transparent
    ''' <summary>
    ''' The colour a Two_Color fill fades to, top to bottom.
    ''' </summary>
    Public clor2 As Color = Color.Transparent
End Class

''' <summary>
''' A preview dialog that, with SelectPrinter, shows a "Print..." button letting the user pick the
''' printer before printing.
''' </summary>
Public Class PrintPreviewDialogSelectPrinter
    Inherits PrintPreviewDialog
    Private ReadOnly tlsSelectPrinter As New ToolStrip With {.Dock = DockStyle.Top, .Visible = False}

    Public Sub New()
        tlsSelectPrinter.Items.Add("Print...", Nothing, AddressOf SelectPrinterAndPrint)
        Controls.Add(tlsSelectPrinter)
    End Sub

    Public Property SelectPrinter As Boolean
        Get
            Return tlsSelectPrinter.Visible
        End Get
        Set(value As Boolean)
            tlsSelectPrinter.Visible = value
        End Set
    End Property

    Private Sub SelectPrinterAndPrint(sender As Object, e As EventArgs)
        Using dlgPrint As New PrintDialog With {.Document = Document, .UseEXDialog = True}
            If dlgPrint.ShowDialog(Me) = DialogResult.OK Then Document.Print()
        End Using
    End Sub
End Class

''' <summary>
''' Data and drawing of the report's bands.
''' </summary>
Public Module Module1
    Private ReadOnly fntSection As New Font("Arial", 9)

    ''' <summary>
    ''' The report's data: its DataSource, or an empty table.
    ''' </summary>
    Public Function GetData(ByVal rpt As Report) As DataTable
        Return If(rpt.DataSource, New DataTable)
    End Function

    ''' <summary>
    ''' A solid brush of clor1, or with Two_Color a top-to-bottom gradient to clor2.
    ''' </summary>
    Public Function GetBrush(ByVal fill As OneColorFill, ByVal rect As Rectangle) As Brush
        If fill.FillMode = OneColorFill.Fill_Mode.Two_Color AndAlso rect.Width > 0 AndAlso rect.Height > 0 Then
            Return New LinearGradientBrush(rect, fill.clor1, fill.clor2, LinearGradientMode.Vertical)
        End If
        Return New SolidBrush(fill.clor1)
    End Function

    ''' <summary>
    ''' The texts a line shows in its cells: a detail row's values, a group's key values, or "Page n
    ''' of N" on a page band; none for a filler line.
    ''' </summary>
    Private Function LineTexts(ByVal i As Integer, ByVal rpt As Report, ByVal DT As DataTable, ByVal page As Integer, ByVal pages As Integer, ByVal NullSection As Boolean) As List(Of String)
        Dim sec As Section = rpt.sections(i)
        Dim texts As New List(Of String)
        If NullSection OrElse DT Is Nothing Then Return texts
        If sec.SectionType = SecType.Footer Then
            texts.Add("Page " & page & " of " & pages)
        ElseIf sec.SectionType = SecType.Detail Then
            If DT.Rows.Count > 0 Then texts.AddRange(DT.Rows(0).ItemArray.Select(Function(v) v.ToString))
        ElseIf sec.GrpOn.Trim <> "" AndAlso DT.Rows.Count > 0 Then
            texts.AddRange(sec.GrpOn.Split(","c).Select(Function(c) DT.Rows(0)(c.Trim).ToString))
        End If
        Return texts
    End Function

    ''' <summary>
    ''' Paints line i's band at (x, y) with br and writes its texts across rpt.w, one cell each.
    ''' </summary>
    Public Sub PrintSection(ByVal g As Graphics, ByVal i As Integer, ByVal x As Integer, ByVal y As Integer, ByVal rpt As Report, ByVal br As Brush, ByVal DT As DataTable,
                            Optional ByVal rowIndex As Integer = 0, Optional ByVal page As Integer = 1, Optional ByVal pages As Integer = 1,
                            Optional ByVal vshade As Boolean = False, Optional ByVal h As Integer = 0, Optional ByVal NullSection As Boolean = False)
        If h <= 0 Then h = rpt.sections(i).h
        g.FillRectangle(br, x, y, rpt.w, h)
        Dim texts As List(Of String) = LineTexts(i, rpt, DT, page, pages, NullSection)
        For c As Integer = 0 To texts.Count - 1
            Dim cellWidth As Single = CSng(rpt.w / texts.Count)
            g.DrawString(texts(c), fntSection, Brushes.Black, New RectangleF(x + c * cellWidth, y, cellWidth, h))
        Next
    End Sub

    ''' <summary>
    ''' The height line i needs for its texts in cells across rpt.w, never less than the band's h.
    ''' </summary>
    Public Function PrintSectionH(ByVal g As Graphics, ByVal i As Integer, Optional ByVal x As Integer = 0, Optional ByVal y As Integer = 0, Optional ByVal rpt As Report = Nothing, Optional ByVal DT As DataTable = Nothing,
                                  Optional ByVal rowIndex As Integer = 0, Optional ByVal page As Integer = 1, Optional ByVal pages As Integer = 1, Optional ByVal NullSection As Boolean = False) As Single
        Dim height As Single = rpt.sections(i).h
        Dim texts As List(Of String) = LineTexts(i, rpt, DT, page, pages, NullSection)
        For Each text As String In texts
            height = Math.Max(height, g.MeasureString(text, fntSection, CInt(rpt.w / texts.Count)).Height)
        Next
        Return height
    End Function

    ''' <summary>
    ''' Shades every second column of the detail block of height TW at (x, y), the columns being
    ''' those of the first detail line from firstLine on, counted from column shadeFrom.
    ''' </summary>
    Public Sub PrintVshade(ByVal g As Graphics, ByVal i As Integer, ByVal x As Integer, ByVal y As Integer, ByVal TW As Integer, ByVal rpt As Report, ByVal shadeFrom As Integer, ByVal lines As List(Of LineData), ByVal firstLine As Integer)
        Dim detail As LineData = lines.Skip(firstLine).FirstOrDefault(Function(l) l.SecID = i AndAlso l.DT.Columns.Count > 0)
        If detail Is Nothing OrElse TW <= 0 Then Exit Sub
        Dim cellWidth As Single = CSng(rpt.w / detail.DT.Columns.Count)
        Using br As New SolidBrush(Color.FromArgb(40, Color.Gray))
            For c As Integer = shadeFrom + 1 To detail.DT.Columns.Count - 1 Step 2
                g.FillRectangle(br, x + c * cellWidth, y, cellWidth, TW)
            Next
        End Using
    End Sub
End Module
