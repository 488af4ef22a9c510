' An iTextSharp page-event handler that draws each page's header, its left and right side panels,
' the footer tables and an optional diagonal watermark, and at close writes the total page count
' into a shared template. The constructor filters the shared report DataTables by report id and by
' section code (PH, PF, PHL, PHR) and loads each table's data once. iTextSharp then calls
' OnOpenDocument first, which creates the fonts and PageNoTemplate. After that it calls OnEndPage
' for every page, which builds the tables through clsiTextSharpClass.CreateTable, and finally
' OnCloseDocument. PageNoTemplate must exist before the first OnEndPage, because every
' clsiTextSharpClass gets it.
Imports NPOI.HSSF.UserModel
Imports NPOI.HPSF
Imports NPOI.POIFS.FileSystem
Imports NPOI.XSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util
Imports NPOI.SS.Formula.Eval
Imports NPOI.OpenXmlFormats.Dml.Chart
Imports System.Windows.Forms
Imports System.Data
Imports System
Imports System.IO
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Web
Imports System.IO.Directory
Imports ClosedXML.Excel
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.exceptions
Imports iTextSharp.text.html
Imports System.Drawing.Color
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports iTextSharp.text.html.WebColors
Imports System.Threading.Thread
Imports GarviVio.clsCreateReport


''' <summary>
''' Holds each section's table rows and their loaded data between construction and the page events.
''' Apart from the watermark drawing state, the per-page results live in fields that each OnEndPage
''' overwrites.
''' </summary>
Public Class clsPageHeader
    Inherits PdfPageEventHelper


    Dim headerTemplate As PdfTemplate
    Dim footerTemplate As PdfTemplate
    Dim leftTemplate As PdfTemplate

    Private ReportDisplayFormat As String

    Private _header As String
    Private ReportId As Long

    Private MyReports As DataTable
    Private MyReports_Tables As DataTable
    Private MyReports_Tables_Cells As DataTable
    Private MyReports_Tables_Cells_Controls As DataTable

    Private MyTableDataTable As DataTable
    Private MyFormulaDataTable As DataTable

    ''' <summary>
    ''' The header, footer, left and right arrays are sized with ReDim to Rows.Count, which gives
    ''' indices 0 to Rows.Count. Slot i holds the data for row i of the matching section table, and
    ''' the last slot stays Nothing.
    ''' </summary>
    Private MyFooterTagDataTable() As DataTable
    Private MyFooterFormulaDataTable() As DataTable

    Private MyHeaderTagDataTable() As DataTable
    Private MyHeaderFormulaDataTable() As DataTable

    Private MyLeftTagDataTable() As DataTable
    Private MyLeftFormulaDataTable() As DataTable

    Private MyRightTagDataTable() As DataTable
    Private MyRightFormulaDataTable() As DataTable

    Private MyFooterReports_Tables As DataTable

    Private MyLeft_Tables As DataTable
    Private MyRight_Tables As DataTable

    Private MyDataTable_1 As DataTable
    Private MyDataTable_2 As DataTable
    Private MyDataTable_3 As DataTable
    Private MyDataTable_4 As DataTable
    Private MyTempDataTable As DataTable

    Private forIndex As Integer
    Private forIndex1 As Integer
    ''' <summary>
    ''' Scratch value holding the largest CellWidth of one left or right table while the
    ''' indentations are raised.
    ''' </summary>
    Private IndentationLeftRightValue As Integer
    ''' <summary>
    ''' Sum of the header tables' heights only, without their spacing. It is reset at the start of
    ''' every OnEndPage and pushes the side panels below the header stack.
    ''' </summary>
    Private HeaderTableHeight As Single

    Private HeaderTable As PdfPTable
    Private FooterTable As PdfPTable
    Private LeftTable As PdfPTable
    Private RightTable As PdfPTable

    Dim dblTableWidth() As Single

    Dim objclsCreateReport
    Dim objPdfCell As PdfPCell    'Provides constructors and properties to create and manipulate a cell in PDF
    Dim objPhrase As Phrase
    Dim objParagraph As Paragraph
    Dim objTable As PdfPTable
    Dim TempPdfCell As PdfPCell       'Provides constructors and properties to create and manipulate a cell in PDF
    Dim strPhraseText As String

    Private document As iTextSharp.text.Document
    Private cb As PdfContentByte
    Private bf As BaseFont
    ''' <summary>
    ''' Fallback font for the page count when PageNumberFonts has no BaseFont. Unlike bf, it is
    ''' embedded.
    ''' </summary>
    Private bfPageNo As BaseFont = BaseFont.CreateFont(BaseFont.TIMES_ROMAN, BaseFont.CP1252, BaseFont.EMBEDDED)
    ''' <summary>
    ''' A 30 by 15 point placeholder that is passed to every clsiTextSharpClass so each page can
    ''' place it. Its text is written only once, in OnCloseDocument.
    ''' </summary>
    Private PageNoTemplate As PdfTemplate
    Dim objItextSharp As clsiTextSharpClass
    Dim objBackgroundWorker As BackgroundWorker

#Region "WaterMark"

    Private watermarkText As String = "DEMO APPPLICATION"
    Private fontSize As Single = 50.0F
    ''' <summary>
    ''' The watermark is centred on the point (250, 300), measured in points from the page's
    ''' lower-left corner, and rotated by angle degrees.
    ''' </summary>
    Private xPosition As Single = 250.0F
    Private yPosition As Single = 300.0F
    Private angle As Single = 45
    Dim objWatermarkFont As iTextSharp.text.Font
    Dim objoverPdfContentByte As PdfContentByte
    Dim objWaterMarkPhrase As Phrase
    Dim objPdfGState As PdfGState
    Dim objWaterMarkFontColor As System.Drawing.Color

#End Region


    ''' <summary>
    ''' Everything OnEndPage needs is loaded here once, so no page has to query the shared tables
    ''' again.
    ''' </summary>
    Public Sub New(ByVal lngReportId As Long,
                   ByVal ReportDisplayFormat As String,
                   ByVal BackgroundWorker1 As BackgroundWorker)
        ' The clsCreateReport_1_1 builder is used when CheckApplicationVersion returns a non-empty
        ' string; otherwise the plain clsCreateReport is used. Only the header tables use this
        ' choice.
        Dim ApplicationVersion = CheckApplicationVersion("1.1.0.0")
        If ApplicationVersion <> String.Empty Then
            objclsCreateReport = New clsCreateReport_1_1
        Else
            objclsCreateReport = New clsCreateReport
        End If

        FontFactory.RegisterDirectories()
        'set ProgressBar Control to update process status
        objBackgroundWorker = BackgroundWorker1
        ReportId = lngReportId
        Me.ReportDisplayFormat = ReportDisplayFormat
        ' CopyToDataTable throws when Select finds no rows. This call sits outside any Try, so a
        ' report id with no row makes the constructor fail.
        MyReports = Reports_DT.Select("ReportId=" & ReportId).CopyToDataTable

        WriteErrorLogFile("PRINT PAGE HEADER!")
        'Get table cell elements
        Try
            ' Cells are sorted by row, then column. If the report has no cells, the field stays
            ' Nothing, and the ?. calls further down then yield no width.
            MyReports_Tables_Cells = Reports_Tables_Cells_DT.Select("ReportId=" & ReportId, "RowNo,ColumnNo").CopyToDataTable
        Catch ex As Exception
        End Try

        'Get table Control elements
        Try
            MyReports_Tables_Cells_Controls = Reports_Tables_Cells_Controls_DT.Select("ReportId=" & ReportId).CopyToDataTable
        Catch exp As Exception

        End Try


        ' A section with no tables throws inside CopyToDataTable and is set to Nothing, so
        ' OnEndPage skips it entirely.
        Try
            Try
                MyReports_Tables = Reports_Tables_DT.Select("ReportId=" & ReportId & " AND ReportSection='PH'", "TableSrNo").CopyToDataTable
            Catch exp As Exception
                MyReports_Tables = Nothing
            End Try
            Try
                MyFooterReports_Tables = Reports_Tables_DT.Select("ReportId=" & ReportId & " AND ReportSection='PF'", "TableSrNo").CopyToDataTable
            Catch exp As Exception
                MyFooterReports_Tables = Nothing
            End Try
            Try
                MyLeft_Tables = Reports_Tables_DT.Select("ReportId=" & ReportId & " AND ReportSection='PHL'", "TableSrNo").CopyToDataTable
            Catch exp As Exception
                MyLeft_Tables = Nothing
            End Try

            Try
                MyRight_Tables = Reports_Tables_DT.Select("ReportId=" & ReportId & " AND ReportSection='PHR'", "TableSrNo").CopyToDataTable
            Catch exp As Exception
                MyRight_Tables = Nothing
            End Try

            If MyReports_Tables IsNot Nothing Then
                ReDim MyHeaderTagDataTable(MyReports_Tables.Rows.Count)
                ReDim MyHeaderFormulaDataTable(MyReports_Tables.Rows.Count)
                For forIndex As Integer = 0 To MyReports_Tables.Rows.Count - 1
                    ' Each table is loaded twice: once as its "Formula" data and once as data of
                    ' its own TableType. Both results land at the same index as the table's row.
                    MyHeaderFormulaDataTable(forIndex) = objclsCreateReport.TableDataTable(MyReports_Tables.Rows(forIndex)("TableId"), "Formula")
                    MyHeaderTagDataTable(forIndex) = objclsCreateReport.TableDataTable(MyReports_Tables.Rows(forIndex)("TableId"), MyReports_Tables.Rows(forIndex)("TableType"))
                Next
            End If

            If MyFooterReports_Tables IsNot Nothing Then
                ' From the footer onward a fresh plain clsCreateReport replaces the builder chosen
                ' by version. The footer, left and right tables are therefore always loaded
                ' through clsCreateReport.
                objclsCreateReport = Nothing
                ReDim MyFooterTagDataTable(MyFooterReports_Tables.Rows.Count)
                ReDim MyFooterFormulaDataTable(MyFooterReports_Tables.Rows.Count)
                objclsCreateReport = New clsCreateReport
                For forIndex As Integer = 0 To MyFooterReports_Tables.Rows.Count - 1
                    MyFooterFormulaDataTable(forIndex) = objclsCreateReport.TableDataTable(MyFooterReports_Tables.Rows(forIndex)("TableId"), "Formula")
                    MyFooterTagDataTable(forIndex) = objclsCreateReport.TableDataTable(MyFooterReports_Tables.Rows(forIndex)("TableId"), MyFooterReports_Tables.Rows(forIndex)("TableType"))
                Next
            End If

            If MyLeft_Tables IsNot Nothing Then
                objclsCreateReport = Nothing
                ReDim MyLeftTagDataTable(MyLeft_Tables.Rows.Count)
                ReDim MyLeftFormulaDataTable(MyLeft_Tables.Rows.Count)
                objclsCreateReport = New clsCreateReport
                For forIndex As Integer = 0 To MyLeft_Tables.Rows.Count - 1
                    MyLeftFormulaDataTable(forIndex) = objclsCreateReport.TableDataTable(MyLeft_Tables.Rows(forIndex)("TableId"), "Formula")
                    MyLeftTagDataTable(forIndex) = objclsCreateReport.TableDataTable(MyLeft_Tables.Rows(forIndex)("TableId"), MyLeft_Tables.Rows(forIndex)("TableType"))
                    ' IndentationLeft is only raised here, never lowered, so it holds the widest
                    ' cell of any left panel. A panel without cells counts as 0 wide.
                    IndentationLeftRightValue = Val(MyReports_Tables_Cells?.Compute("Max(CellWidth)", "TableId=" & MyLeft_Tables.Rows(forIndex)("TableId")).ToString)
                    If IndentationLeftRightValue > IndentationLeft Then
                        IndentationLeft = IndentationLeftRightValue
                    End If
                Next
            End If

            If MyRight_Tables IsNot Nothing Then
                objclsCreateReport = Nothing
                ReDim MyRightTagDataTable(MyRight_Tables.Rows.Count)
                ReDim MyRightFormulaDataTable(MyRight_Tables.Rows.Count)
                objclsCreateReport = New clsCreateReport
                For forIndex As Integer = 0 To MyRight_Tables.Rows.Count - 1
                    MyRightFormulaDataTable(forIndex) = objclsCreateReport.TableDataTable(MyRight_Tables.Rows(forIndex)("TableId"), "Formula")
                    MyRightTagDataTable(forIndex) = objclsCreateReport.TableDataTable(MyRight_Tables.Rows(forIndex)("TableId"), MyRight_Tables.Rows(forIndex)("TableType"))
                    ' The right panels raise IndentationRight the same way the left panels raise
                    ' IndentationLeft.
                    IndentationLeftRightValue = Val(MyReports_Tables_Cells?.Compute("Max(CellWidth)", "TableId=" & MyRight_Tables.Rows(forIndex)("TableId")).ToString)
                    If IndentationLeftRightValue > IndentationRight Then
                        IndentationRight = IndentationLeftRightValue
                    End If
                Next
            End If

        Catch exp As Exception

        End Try

        ' The logos are looked up first in the application's startup folder and then, when running
        ' under a web request, under the site root. If neither file exists, the image is left as
        ' it was.
        If System.IO.File.Exists(Application.StartupPath() & "\Logo\Logo_R.jpg") Then
            imgLogoRight = iTextSharp.text.Image.GetInstance(Application.StartupPath() & "\Logo\Logo_R.jpg")
        ElseIf HttpContext.Current IsNot Nothing AndAlso System.IO.File.Exists(HttpContext.Current.Server.MapPath("~\Logo\Logo_R.jpg")) Then
            imgLogoRight = iTextSharp.text.Image.GetInstance(HttpContext.Current.Server.MapPath("~\Logo\Logo_R.jpg"))
        End If

        If System.IO.File.Exists(Application.StartupPath() & "\Logo\Logo_L.jpg") Then
            imgLogoLeft = iTextSharp.text.Image.GetInstance(Application.StartupPath() & "\Logo\Logo_L.jpg")
        ElseIf HttpContext.Current IsNot Nothing AndAlso System.IO.File.Exists(HttpContext.Current.Server.MapPath("~\Logo\Logo_L.jpg")) Then
            imgLogoLeft = iTextSharp.text.Image.GetInstance(HttpContext.Current.Server.MapPath("~\Logo\Logo_L.jpg"))
        End If


#Region "WaterMark"
        ' The named colour DarkGray becomes RGB values for BaseColor. A style of 1 in
        ' FontFactory.GetFont is bold.
        objWaterMarkFontColor = ColorTranslator.FromHtml("DarkGray")
        objWatermarkFont = FontFactory.GetFont("Times-Roman", 50, 1, New BaseColor(objWaterMarkFontColor.R, objWaterMarkFontColor.G, objWaterMarkFontColor.B))
        objWaterMarkPhrase = New Phrase("DEMO APPPLICATION", objWatermarkFont)
        FontFactory.RegisterDirectories()
#End Region

    End Sub

    ''' <summary>
    ''' Nothing is drawn when a page starts. All drawing happens in OnEndPage, after the page's body
    ''' has been laid out.
    ''' </summary>
    Public Overrides Sub OnStartPage(writer As PdfWriter, Mydocument As Document)

    End Sub
    Public Overrides Sub OnOpenDocument(writer As PdfWriter, document As Document)

        Try

            ' This font is not embedded, while the page-number font is. The templates are created
            ' on DirectContent so they can be placed on any page.
            bf = BaseFont.CreateFont(BaseFont.TIMES_ROMAN, BaseFont.CP1252, BaseFont.NOT_EMBEDDED)
            cb = writer.DirectContent
            headerTemplate = cb.CreateTemplate(100, 100)
            footerTemplate = cb.CreateTemplate(50, 50)
            leftTemplate = cb.CreateTemplate(50, 50)
            PageNoTemplate = writer.DirectContent.CreateTemplate(30, 15)
        Catch de As DocumentException
        Catch ioe As System.IO.IOException
        End Try
    End Sub

    Public Overrides Sub OnEndPage(writer As PdfWriter, document As Document)
        MyBase.OnEndPage(writer, document)
        Dim HeaderYPosition As Integer
        Dim HeaderYLimit As Integer = 0
        ' A new clsiTextSharpClass is built for each section on every page, carrying that
        ' section's code. CreateTable is therefore always called in the right section's context.
        objItextSharp = New clsiTextSharpClass(ReportId, "PH", writer, document, ReportDisplayFormat, objBackgroundWorker, Nothing, PageNoTemplate)
        HeaderTableHeight = 0

        If MyReports_Tables IsNot Nothing Then
            For forIndex As Integer = 0 To MyReports_Tables.Rows.Count - 1

                HeaderTable = objItextSharp.CreateTable(forIndex, MyHeaderTagDataTable(forIndex))

                If forIndex = 0 Then
                    ' PDF y values grow upward from the bottom. For example, on a page 842 high
                    ' with SpacingBefore 20, the first table's top is at 822. A table 60 high with
                    ' SpacingAfter 10 then sets the limit to 752, and the next table's top is
                    ' placed there.
                    HeaderYPosition = document.PageSize.Height - MyReports_Tables.Rows(forIndex)("SpacingBefore")
                    HeaderYLimit = HeaderYPosition - HeaderTable.TotalHeight - MyReports_Tables.Rows(forIndex)("SpacingAfter")
                Else
                    HeaderYPosition = HeaderYLimit
                    HeaderYLimit = HeaderYPosition - HeaderTable.TotalHeight - MyReports_Tables.Rows(forIndex)("SpacingAfter")
                End If

                ' Header tables span the full width between the margins. WriteSelectedRows(0, -1)
                ' writes every row, going downward from HeaderYPosition.
                HeaderTable.TotalWidth = document.PageSize.Width - document.LeftMargin - document.RightMargin

                HeaderTable.WriteSelectedRows(0, -1, document.LeftMargin, HeaderYPosition, writer.DirectContent)

                ' Only the table height is added here, not its spacing, so the side panels start
                ' right below the tables themselves.
                HeaderTableHeight += HeaderTable.TotalHeight

            Next
        End If


        ' Header Left and Right area
        If MyLeft_Tables IsNot Nothing Then
            objItextSharp = New clsiTextSharpClass(ReportId, "PHL", writer, document, ReportDisplayFormat, objBackgroundWorker, Nothing, PageNoTemplate)
            For forIndex As Integer = 0 To MyLeft_Tables.Rows.Count - 1
                LeftTable = objItextSharp.CreateTable(forIndex, MyLeftTagDataTable(forIndex))

                If forIndex = 0 Then
                    ' The first left panel starts 10 points below the header stack, less its own
                    ' SpacingBefore. Later panels stack downward just as the header tables do.
                    HeaderYPosition = document.PageSize.Height - 10 - HeaderTableHeight - MyLeft_Tables.Rows(forIndex)("SpacingBefore")
                    HeaderYLimit = HeaderYPosition - LeftTable.TotalHeight - MyLeft_Tables.Rows(forIndex)("SpacingAfter")
                Else
                    HeaderYPosition = HeaderYLimit
                    HeaderYLimit = HeaderYPosition - LeftTable.TotalHeight - MyLeft_Tables.Rows(forIndex)("SpacingAfter")
                End If

                ' dblTableCellWidth is read as a percentage of the content width. With 500 points
                ' between margins and a value of 20, the panel is 100 points wide.
                LeftTable.TotalWidth = (document.PageSize.Width - document.LeftMargin - document.RightMargin) * (objItextSharp.dblTableCellWidth / 100)
                LeftTable.WriteSelectedRows(0, -1, document.LeftMargin, HeaderYPosition, writer.DirectContent)

            Next

        End If
        ' Right  Table
        If MyRight_Tables IsNot Nothing Then
            objItextSharp = New clsiTextSharpClass(ReportId, "PHR", writer, document, ReportDisplayFormat, objBackgroundWorker, Nothing, PageNoTemplate)
            For forIndex As Integer = 0 To MyRight_Tables.Rows.Count - 1
                RightTable = objItextSharp.CreateTable(forIndex, MyRightTagDataTable(forIndex))


                If forIndex = 0 Then
                    HeaderYPosition = document.PageSize.Height - 10 - HeaderTableHeight - MyRight_Tables.Rows(forIndex)("SpacingBefore")
                    HeaderYLimit = HeaderYPosition - RightTable.TotalHeight - MyRight_Tables.Rows(forIndex)("SpacingAfter")
                Else
                    HeaderYPosition = HeaderYLimit
                    HeaderYLimit = HeaderYPosition - RightTable.TotalHeight - MyRight_Tables.Rows(forIndex)("SpacingAfter")
                End If

                RightTable.TotalWidth = ((document.PageSize.Width - document.LeftMargin - document.RightMargin) * (objItextSharp.dblTableCellWidth / 100))
                ' Right panels are aligned to the right margin. For example, with a page 595 wide,
                ' a right margin of 36 and a table 100 wide, the table's left edge is at 459.
                RightTable.WriteSelectedRows(0, -1, document.PageSize.Width - document.RightMargin - RightTable.TotalWidth, HeaderYPosition, writer.DirectContent)
            Next
        End If


        ' PAGE FOOTER 
        HeaderYPosition = 0
        ' The footer stacks upward from the bottom, so the header's running positions are cleared
        ' first.
        HeaderYLimit = 0

        objItextSharp = New clsiTextSharpClass(ReportId, "PF", writer, document, ReportDisplayFormat, objBackgroundWorker, Nothing, PageNoTemplate)

        If MyFooterReports_Tables IsNot Nothing Then
            ' The footer tables are walked last to first. The bottom-most table is placed first,
            ' and each earlier table is stacked above the one placed before it.
            For forIndex As Integer = MyFooterReports_Tables.Rows.Count - 1 To 0 Step -1
                FooterTable = objItextSharp.CreateTable(forIndex, MyFooterTagDataTable(forIndex))

                If forIndex = MyFooterReports_Tables.Rows.Count - 1 Then
                    ' A table is written downward from its top y. With SpacingAfter 10, the last
                    ' table's top is at y 60 and the limit becomes 70; a table of height 40 before
                    ' it has its top at 105, and its bottom at 65.
                    HeaderYPosition = document.PageSize.GetBottom(50) + MyFooterReports_Tables.Rows(forIndex)("SpacingAfter")
                    HeaderYLimit = HeaderYPosition + MyFooterReports_Tables.Rows(forIndex)("SpacingAfter")
                Else
                    ' Each earlier footer table's bottom is placed 5 points below the running limit.
                    HeaderYPosition = HeaderYLimit - 5 + FooterTable.TotalHeight
                    ' The limit moves up by this table's SpacingAfter, which opens the gap below
                    ' the next earlier table.
                    HeaderYLimit = HeaderYPosition + MyFooterReports_Tables.Rows(forIndex)("SpacingAfter")
                End If


                ' Footer tables use the same full content width as the header tables.
                FooterTable.TotalWidth = document.PageSize.Width - document.LeftMargin - document.RightMargin

                FooterTable.WriteSelectedRows(0, -1, document.LeftMargin, HeaderYPosition, writer.DirectContent)

            Next
        End If


        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Print WaterMark 
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''


        If strApplicationLicense = "NL" Then

            ' The watermark is drawn only when strApplicationLicense is "NL". Any error is logged
            ' and the page is still completed.
            Try

                objoverPdfContentByte = writer.DirectContent
                ' SaveState and RestoreState enclose the 50% opacity, so it applies only to the
                ' watermark and not to later drawing on this page.
                objoverPdfContentByte.SaveState()

                objPdfGState = New PdfGState()
                objPdfGState.FillOpacity = 0.5F ' 50% transparency

                objoverPdfContentByte.SetGState(objPdfGState)

                'showing diagonal watermark
                ColumnText.ShowTextAligned(objoverPdfContentByte, 1, objWaterMarkPhrase, xPosition, yPosition, angle)

                objoverPdfContentByte.RestoreState()

            Catch ex As Exception
                WriteErrorLogFile("WRITING WATER MARK:- " & ex.Message)
            End Try


        End If

        ' Progress is reported once per finished page, together with that page's number.
        strProgress = "PROCESSING PAGE: -" & writer.PageNumber
        UpdateProgressBar(-1, 100, objBackgroundWorker)

    End Sub
    ''' <summary>
    ''' Runs once, after the last page is done. The single text written into PageNoTemplate then
    ''' shows on every page where it was placed.
    ''' </summary>
    Public Overrides Sub OnCloseDocument(writer As PdfWriter, document As Document)
        MyBase.OnCloseDocument(writer, document)

        ' Without PageNumberFonts the template stays empty, and the pages show no total.
        If PageNumberFonts IsNot Nothing Then

            PageNoTemplate.BeginText()

            Try

                ' When the configured font has no BaseFont, the embedded Times Roman is used at
                ' the configured size.
                If PageNumberFonts.BaseFont Is Nothing Then
                    PageNoTemplate.SetFontAndSize(bfPageNo, PageNumberFonts.Size)
                Else
                    PageNoTemplate.SetFontAndSize(PageNumberFonts.BaseFont, PageNumberFonts.Size)
                End If

                PageNoTemplate.SetColorFill(PageNumberFonts.Color)
            Catch ex As Exception
                WriteErrorLogFile("OnCloseDocument" & vbCrLf & ex.Message)
            End Try


            ' At close, writer.PageNumber is one past the last page. For example, a 12-page
            ' document reads 13 here, so "12" is written.
            PageNoTemplate.ShowText((writer.PageNumber - 1).ToString())
            PageNoTemplate.EndText()

        End If

    End Sub


End Class
