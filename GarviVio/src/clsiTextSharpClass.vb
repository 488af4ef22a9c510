Imports System.ComponentModel
Imports System.Globalization
Imports iTextSharp.text
Imports iTextSharp.text.pdf

''' <summary>
''' Builds the PDF table of one report table of a section (PH, PHL, PHR, PF or DS) from its cells
''' and their controls, filled from the report's parameter row and the table's tag data.
''' </summary>
Public Class clsiTextSharpClass
    ''' <summary>
    ''' Only these five values are kept from the constructor's arguments.
    ''' </summary>
    Private ReadOnly lngReportId As Long
    Private ReadOnly strReportSection As String
    Private ReadOnly objWriter As PdfWriter
    Private ReadOnly objDocument As Document
    ''' <summary>
    ''' It may be Nothing, as CreateReport passes it. In that case a page-number control shows only
    ''' "Page n of ".
    ''' </summary>
    Private ReadOnly objPageNoTemplate As PdfTemplate
    ''' <summary>
    ''' The width of the table built last, as a percentage of the page's content width.
    ''' </summary>
    Public dblTableCellWidth As Single = 100

    ''' <summary>
    ''' The display format, worker and formula table are taken as the callers pass them; the tables
    ''' are laid out from the document's width, the writer, the report's tables and the page-count
    ''' template.
    ''' </summary>
    Public Sub New(ByVal lngReportId As Long, ByVal strReportSection As String, ByVal objWriter As PdfWriter, ByVal objDocument As Document, ByVal strDisplayFormat As String, ByVal objBackgroundWorker As BackgroundWorker, ByVal objFormulaDataTable As DataTable, ByVal objPageNoTemplate As PdfTemplate)
        Me.lngReportId = lngReportId
        Me.strReportSection = strReportSection
        Me.objWriter = objWriter
        Me.objDocument = objDocument
        Me.objPageNoTemplate = objPageNoTemplate
    End Sub

    ''' <summary>
    ''' The table at intTableIndex of the section (tables in TableSrNo order). A DAT table repeats
    ''' its data row, the first row holding a LogDateTime, SrNo or ReportTag control, once per row
    ''' of dtTagData; the rows above it come once before, the rows below once after.
    ''' </summary>
    Public Function CreateTable(ByVal intTableIndex As Integer, ByVal dtTagData As DataTable) As PdfPTable
        ' The section's tables are selected again in TableSrNo order, so intTableIndex must match
        ' the caller's order. An index past the end fails here.
        Dim drTable As DataRow = Reports_Tables_DT.Select("ReportId=" & lngReportId & " AND ReportSection='" & strReportSection & "'", "TableSrNo")(intTableIndex)
        Dim drCells() As DataRow = Reports_Tables_Cells_DT.Select("TableId=" & drTable("TableId"), "RowNo,ColumnNo")
        ' A blank or zero TableWidth means the full content width (100%).
        dblTableCellWidth = If(Val(drTable("TableWidth") & "") > 0, CSng(Val(drTable("TableWidth"))), 100)
        ' The column count is the highest ColumnNo plus one, so cells in columns 0 and 3 give four
        ' columns. A table without cells gets one empty column.
        Dim intColumns As Integer = If(drCells.Length = 0, 1, drCells.Max(Function(c) CInt(c("ColumnNo"))) + 1)
        Dim sngWidths(intColumns - 1) As Single
        For intColumn As Integer = 0 To intColumns - 1
            Dim drFirst As DataRow = drCells.FirstOrDefault(Function(c) CInt(c("ColumnNo")) = intColumn)
            ' Relative widths come from each column's first cell in RowNo order, and a blank or
            ' zero width counts as 1. Widths 2 and 1 give the columns two-thirds and one-third.
            sngWidths(intColumn) = If(drFirst IsNot Nothing AndAlso Val(drFirst("CellWidth") & "") > 0, CSng(Val(drFirst("CellWidth"))), 1)
        Next
        Dim objTable As New PdfPTable(intColumns)
        objTable.SetWidths(sngWidths)
        objTable.WidthPercentage = dblTableCellWidth
        objTable.SpacingBefore = CSng(Val(drTable("SpacingBefore") & ""))
        objTable.SpacingAfter = CSng(Val(drTable("SpacingAfter") & ""))

        ' Only row numbers that have cells become rows, so gaps in RowNo are closed up.
        Dim intRows() As Integer = drCells.Select(Function(c) CInt(c("RowNo"))).Distinct.OrderBy(Function(r) r).ToArray
        Dim intDataRow As Integer = -1
        ' The data row stays -1 unless this is a DAT table with tag data. In that case it is the
        ' row of the first cell, in row and column order, that holds a LogDateTime, SrNo or
        ' ReportTag control.
        If drTable("TableType") & "" = TableType.DAT AndAlso dtTagData IsNot Nothing Then
            For Each drCell As DataRow In drCells
                If Controls(drCell).Any(Function(c) {Control_Type.LogDateTime, Control_Type.SrNo, Control_Type.ReportTag}.Contains(CType(CInt(c("ControlType")), Control_Type))) Then
                    intDataRow = CInt(drCell("RowNo"))
                    Exit For
                End If
            Next
        End If
        For Each intRow As Integer In intRows
            If intRow = intDataRow Then
                ' When the tag data has no rows, the data row does not appear at all.
                For intDataIndex As Integer = 0 To dtTagData.Rows.Count - 1
                    AddRow(objTable, drCells, intRow, intColumns, dtTagData, intDataIndex)
                Next
            Else
                ' -1 marks a row outside the data rows. Here ReportTag shows the last data row,
                ' and LogDateTime and SrNo show nothing.
                AddRow(objTable, drCells, intRow, intColumns, dtTagData, -1)
            End If
        Next
        ' A width gives the table its TotalHeight, by which the page header and footer stack tables.
        objTable.TotalWidth = (objDocument.PageSize.Width - objDocument.LeftMargin - objDocument.RightMargin) * dblTableCellWidth / 100
        Return objTable
    End Function

    Private Sub AddRow(ByVal objTable As PdfPTable, ByVal drCells() As DataRow, ByVal intRow As Integer, ByVal intColumns As Integer, ByVal dtTagData As DataTable, ByVal intDataIndex As Integer)
        ' Every column gets a cell, even one without a cell record, so each row is complete and
        ' PdfPTable moves on to the next row.
        For intColumn As Integer = 0 To intColumns - 1
            Dim drCell As DataRow = drCells.FirstOrDefault(Function(c) CInt(c("RowNo")) = intRow AndAlso CInt(c("ColumnNo")) = intColumn)
            Dim objCell As New PdfPCell(New Phrase(String.Empty))
            If drCell IsNot Nothing Then
                Dim objPhrase As New Phrase
                Dim objImage As Image = Nothing
                For Each drControl As DataRow In Controls(drCell)
                    Dim objFont As Font = GetFont(drControl("ControlFonts") & "", drControl("ControlColor") & "")
                    Select Case CType(CInt(drControl("ControlType")), Control_Type)
                        Case Control_Type.PageNumber
                            ' The page number shows the writer's page at the time the table is
                            ' built. Its font is also stored in the shared PageNumberFonts.
                            PageNumberFonts = objFont
                            objPhrase.Add(New Chunk("Page " & objWriter.PageNumber & " of ", objFont))
                            ' The page-count template is placed as an inline image lowered by 2
                            ' points.
                            If objPageNoTemplate IsNot Nothing Then objPhrase.Add(New Chunk(Image.GetInstance(objPageNoTemplate), 0, -2))
                        Case Control_Type.LeftLogo
                            ' An image control replaces the cell's text. When a cell has several
                            ' image controls, the last one wins.
                            objImage = imgLogoLeft
                        Case Control_Type.RightLogo
                            objImage = imgLogoRight
                        Case Control_Type.Graph
                            objImage = CreateGraph(drControl, dtTagData)
                        Case Else
                            objPhrase.Add(New Chunk(ControlValue(drControl, dtTagData, intDataIndex), objFont))
                    End Select
                Next
                ' True makes the image fit the cell's width.
                objCell = If(objImage IsNot Nothing, New PdfPCell(objImage, True), New PdfPCell(objPhrase))
                ' A blank CellBorder keeps iTextSharp's default border. A blank alignment reads as
                ' 0.
                If drCell("CellBorder") & "" <> String.Empty Then objCell.Border = CInt(drCell("CellBorder"))
                objCell.HorizontalAlignment = CInt(Val(drCell("CellAlignment") & ""))
            End If
            objTable.AddCell(objCell)
        Next
    End Sub

    Private Function Controls(ByVal drCell As DataRow) As DataRow()
        ' Controls are taken in ControlId order, which fixes the order of their text within a
        ' cell.
        Return Reports_Tables_Cells_Controls_DT.Select("CellId=" & drCell("CellId"), "ControlId")
    End Function

    ''' <summary>
    ''' The text a control shows; intDataIndex is the row of dtTagData a DAT data row stands for.
    ''' </summary>
    Private Function ControlValue(ByVal drControl As DataRow, ByVal dtTagData As DataTable, ByVal intDataIndex As Integer) As String
        Dim enmType As Control_Type = CType(CInt(drControl("ControlType")), Control_Type)
        ' The type's enum name is used below as a column or field name: in ApplicationSetup, in
        ' the e-signature log and in ReportFormDataTable.
        Dim strTypeName As String = [Enum].GetName(GetType(Control_Type), enmType)
        ' Empty when the control has no tag.
        Dim strColumn As String = TagColumn(drControl)
        Select Case enmType
            Case Control_Type.TextLabel
                Return drControl("ControlText") & ""
            Case Control_Type.LogDateTime
                ' LogDateTime and SrNo give values only in data rows; elsewhere they end at the
                ' empty return at the bottom.
                If intDataIndex >= 0 Then Return dtTagData.Rows(intDataIndex)("LogDateTime") & ""
            Case Control_Type.SrNo
                If intDataIndex >= 0 Then Return (intDataIndex + 1).ToString
            Case Control_Type.ReportTag
                If dtTagData Is Nothing OrElse Not dtTagData.Columns.Contains(strColumn) OrElse dtTagData.Rows.Count = 0 Then Return String.Empty
                ' Outside the data rows a tag shows the last row's value, which is its latest
                ' value in the window.
                Return dtTagData.Rows(If(intDataIndex >= 0, intDataIndex, dtTagData.Rows.Count - 1))(strColumn) & ""
            Case Control_Type.Summary_Min, Control_Type.Summary_Max, Control_Type.Summary_Avg, Control_Type.Summary_Sum, Control_Type.Summary_MKT
                ' The summary covers the whole column, using only the values that parse as
                ' numbers.
                Return Summary(enmType, TagValues(dtTagData, strColumn))
            Case Control_Type.PrintDateTime
                Return TranslateDateTime(Now)
            Case Control_Type.CompanyName, Control_Type.ApplicationName
                ' ApplicationSetup is loaded once into the shared field and reused afterwards.
                If ApplicationSetup_DT Is Nothing Then ApplicationSetup_DT = GetSQLiteDataTable("SELECT * FROM ApplicationSetup", strConfigDBName, False)
                If ApplicationSetup_DT IsNot Nothing AndAlso ApplicationSetup_DT.Rows.Count > 0 Then Return ApplicationSetup_DT.Rows(0)(strTypeName) & ""
            ' This range relies on the e-signature members lying between L1 and UserComments_L3 in
            ' the enum's order.
            Case Control_Type.ESignature_LogDateTime_L1 To Control_Type.ESignature_UserComments_L3
                ' The name's last character gives the level and its second "_" part gives the
                ' field: ESignature_UserComments_L3 reads UserComments from log row 3, which is
                ' index 2, and needs at least three rows.
                Dim intLevel As Integer = CInt(strTypeName.Substring(strTypeName.Length - 1))
                Dim strField As String = strTypeName.Split("_"c)(1)
                If Reports_ESignature_Log IsNot Nothing AndAlso Reports_ESignature_Log.Rows.Count >= intLevel Then Return Reports_ESignature_Log.Rows(intLevel - 1)(strField) & ""
                Return String.Empty
            Case Else
                ' Any other type shows the report parameter column with the same name as the type,
                ' falling back to the control's own text.
                If ReportFormDataTable IsNot Nothing AndAlso ReportFormDataTable.Columns.Contains(strTypeName) AndAlso ReportFormDataTable.Rows.Count > 0 Then
                    Return ReportFormDataTable.Rows(0)(strTypeName) & ""
                End If
                Return drControl("ControlText") & ""
        End Select
        Return String.Empty
    End Function

    ''' <summary>
    ''' The "[TagConfigId]" column of the control's tag: the row for the report's unit, else the
    ''' first.
    ''' </summary>
    Private Function TagColumn(ByVal drControl As DataRow) As String
        Dim drTags() As DataRow = Reports_Tables_Cells_Controls_Tags_DT.Select("ControlId=" & drControl("ControlId"))
        If drTags.Length = 0 Then Return String.Empty
        ' The sub-unit takes precedence over the unit.
        Dim strUnit As String = If(ReportFormDataTable.Rows(0)("Sub_UnitId") & "" <> String.Empty, ReportFormDataTable.Rows(0)("Sub_UnitId") & "", ReportFormDataTable.Rows(0)("UnitId") & "")
        ' With no unit, or no tag for that unit, the control's first tag is used.
        Dim drTag As DataRow = If(drTags.FirstOrDefault(Function(t) t("UnitId") & "" = strUnit AndAlso strUnit <> String.Empty), drTags(0))
        Return "[" & drTag("TagConfigId") & "]"
    End Function

    Private Shared Function TagValues(ByVal dtTagData As DataTable, ByVal strColumn As String) As List(Of Double)
        Dim dblValues As New List(Of Double)
        If dtTagData Is Nothing OrElse Not dtTagData.Columns.Contains(strColumn) Then Return dblValues
        Dim dblValue As Double
        For Each dr As DataRow In dtTagData.Rows
            ' Values are parsed with the invariant culture and without thousands separators, so
            ' "1.5" counts and blank or non-numeric cells are skipped.
            If Double.TryParse(dr(strColumn) & "", NumberStyles.Float, CultureInfo.InvariantCulture, dblValue) Then dblValues.Add(dblValue)
        Next
        Return dblValues
    End Function

    ''' <summary>
    ''' Min, max, average, sum or mean kinetic temperature (°C, activation energy 83.144 kJ/mol) of
    ''' the values, to two decimals; empty when there are none.
    ''' </summary>
    Public Shared Function Summary(ByVal enmType As Control_Type, ByVal dblValues As List(Of Double)) As String
        If dblValues.Count = 0 Then Return String.Empty
        Dim dblResult As Double
        Select Case enmType
            Case Control_Type.Summary_Min : dblResult = dblValues.Min
            Case Control_Type.Summary_Max : dblResult = dblValues.Max
            Case Control_Type.Summary_Avg : dblResult = dblValues.Average
            Case Control_Type.Summary_Sum : dblResult = dblValues.Sum
            Case Else
                ' 83144 J/mol divided by 8.3144 J/(mol·K) gives ΔH/R = 10000 K.
                Const dblDeltaHOverR As Double = 83144 / 8.3144
                ' Every type not listed above ends here. It converts each temperature to kelvin,
                ' averages exp(−ΔH/RT) and inverts that, then returns to °C. All values 25 give
                ' exp(−10000/298.15), which inverts to 298.15 K and so 25.00.
                dblResult = dblDeltaHOverR / -Math.Log(dblValues.Average(Function(t) Math.Exp(-dblDeltaHOverR / (t + 273.15)))) - 273.15
        End Select
        ' The result always has two decimals and a point separator, such as "12.30".
        Return dblResult.ToString("0.00", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' A font from a text such as "Arial, 9.75pt, style=Bold" and a colour name.
    ''' </summary>
    Private Shared Function GetFont(ByVal strFont As String, ByVal strColor As String) As Font
        ' The first comma part is the font family, and an empty family becomes Helvetica.
        Dim strParts() As String = strFont.Split(","c)
        Dim sngSize As Single = 9
        For Each strPart As String In strParts
            ' A part ending in "pt" sets the size, so "9.75pt" gives 9.75. Without one the size
            ' stays 9.
            If strPart.Trim.EndsWith("pt") Then sngSize = CSng(Val(strPart.Trim.Replace("pt", "")))
        Next
        Dim intStyle As Integer = If(strFont.Contains("Bold"), Font.BOLD, 0) Or If(strFont.Contains("Italic"), Font.ITALIC, 0) Or If(strFont.Contains("Underline"), Font.UNDERLINE, 0)
        ' An empty colour is black, and Color.FromName gives zero RGB, which is also black, for a
        ' name it does not know.
        Dim objColor As System.Drawing.Color = System.Drawing.Color.FromName(If(strColor = String.Empty, "Black", strColor))
        Return FontFactory.GetFont(If(strParts(0).Trim = String.Empty, FontFactory.HELVETICA, strParts(0).Trim), sngSize, intStyle, New BaseColor(objColor.R, objColor.G, objColor.B))
    End Function

    ''' <summary>
    ''' A plain line chart of the control's graph tags over the tag data, one colour per series.
    ''' </summary>
    Private Function CreateGraph(ByVal drControl As DataRow, ByVal dtTagData As DataTable) As Image
        Const sngWidth As Single = 400, sngHeight As Single = 200, sngMargin As Single = 20
        ' The chart is drawn on a 400 by 200 point template with a 20 point margin. The first
        ' strokes draw the left and bottom axes.
        Dim objTemplate As PdfTemplate = objWriter.DirectContent.CreateTemplate(sngWidth, sngHeight)
        objTemplate.SetColorStroke(BaseColor.Black)
        objTemplate.MoveTo(sngMargin, sngHeight - sngMargin)
        objTemplate.LineTo(sngMargin, sngMargin)
        objTemplate.LineTo(sngWidth - sngMargin, sngMargin)
        objTemplate.Stroke()
        Dim strColumns As New List(Of String)
        ' Series come from the graph rows of every tag of the control, one "[TagConfigId]" column
        ' each.
        For Each drTag As DataRow In Reports_Tables_Cells_Controls_Tags_DT.Select("ControlId=" & drControl("ControlId"))
            For Each drGraph As DataRow In Reports_Tables_Cells_Controls_Graph_DT.Select("ControlTagId=" & drTag("ControlTagId"))
                strColumns.Add("[" & drGraph("TagConfigId") & "]")
            Next
        Next
        ' Series with no numeric values are dropped, so colours follow the order of the series
        ' that remain.
        Dim objSeries As List(Of List(Of Double)) = strColumns.Select(Function(c) TagValues(dtTagData, c)).Where(Function(v) v.Count > 0).ToList
        If objSeries.Count > 0 Then
            ' All series share one scale. A flat range is widened by 1 so that the division below
            ' is never by zero.
            Dim dblMin As Double = objSeries.Min(Function(v) v.Min), dblMax As Double = objSeries.Max(Function(v) v.Max)
            If dblMax = dblMin Then dblMax = dblMin + 1
            Dim objColors() As BaseColor = {BaseColor.Blue, BaseColor.Red, BaseColor.Green, BaseColor.Orange, BaseColor.Magenta}
            For intSeries As Integer = 0 To objSeries.Count - 1
                Dim dblValues As List(Of Double) = objSeries(intSeries)
                ' Colours repeat after five series.
                objTemplate.SetColorStroke(objColors(intSeries Mod objColors.Length))
                For intPoint As Integer = 0 To dblValues.Count - 1
                    ' Points are spread evenly across 360 points: five points sit at x 20, 110,
                    ' 200, 290 and 380. A single point sits at x 20.
                    Dim sngX As Single = sngMargin + CSng((sngWidth - 2 * sngMargin) * intPoint / Math.Max(1, dblValues.Count - 1))
                    ' The lowest value is drawn at y 20 and the highest at y 180.
                    Dim sngY As Single = sngMargin + CSng((sngHeight - 2 * sngMargin) * (dblValues(intPoint) - dblMin) / (dblMax - dblMin))
                    If intPoint = 0 Then objTemplate.MoveTo(sngX, sngY) Else objTemplate.LineTo(sngX, sngY)
                Next
                objTemplate.Stroke()
            Next
        End If
        Return Image.GetInstance(objTemplate)
    End Function
End Class
