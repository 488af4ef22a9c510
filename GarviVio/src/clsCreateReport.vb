Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports ClosedXML.Excel
Imports iTextSharp.text
Imports iTextSharp.text.pdf

''' <summary>
''' Writes the report held in Reports_DT and the Reports_Tables… tables, for the window and
''' parameters of ReportFormDataTable row 0, to pdfPath.
''' </summary>
Public Class clsCreateReport
    ''' <summary>
    ''' A PDF whose page header, side and footer tables come from clsPageHeader and whose body holds
    ''' the data-section ('DS') tables in TableSrNo order. When the report's ReportOutput is not
    ''' PDF, pdfPath then holds the body as an .xlsx workbook instead.
    ''' </summary>
    Public Sub CreateReport(ByVal lngReportId As Long, ByVal strDisplayFormat As String, ByVal objBackgroundWorker As BackgroundWorker)
        ' The report must be in Reports_DT; an unknown id fails here with an index error.
        Dim drReport As DataRow = Reports_DT.Select("ReportId=" & lngReportId)(0)
        ' pdfPath is shared, so callers read the output's location from it afterwards. Each run of
        ' the same report overwrites the same file in the application folder.
        pdfPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Report_" & lngReportId & ".pdf")
        ' An empty PageSize falls back to A4. Any other value is passed to iTextSharp's page-size
        ' name lookup.
        Dim objPageSize As Rectangle = PageSize.GetRectangle(If(drReport("PageSize") & "" = String.Empty, "A4", drReport("PageSize") & ""))
        ' Only "L" turns the page to landscape; every other value keeps portrait.
        If drReport("PageOrientation") & "" = "L" Then objPageSize = objPageSize.Rotate()
        ' Reset for each report before clsPageHeader is built. Whatever the indents hold after
        ' that construction is added to the left and right margins.
        IndentationLeft = 0
        IndentationRight = 0
        Dim objPageHeader As New clsPageHeader(lngReportId, strDisplayFormat, objBackgroundWorker)
        ' Margins are in points. Empty columns default to 36 left and right, 120 top and 90
        ' bottom.
        Dim objDocument As New Document(objPageSize, Margin(drReport, "MarginLeft", 36) + IndentationLeft, Margin(drReport, "MarginRight", 36) + IndentationRight, Margin(drReport, "MarginTop", 120), Margin(drReport, "MarginBottom", 90))
        Dim objTables As New List(Of PdfPTable)
        Using objStream As New FileStream(pdfPath, FileMode.Create)
            Dim objWriter As PdfWriter = PdfWriter.GetInstance(objDocument, objStream)
            ' The page event must be attached before Open so that it also runs for the first page.
            objWriter.PageEvent = objPageHeader
            objDocument.Open()
            ' Sorted by TableSrNo, so intTable is also the index that CreateTable uses in its own
            ' TableSrNo-sorted select of the DS section; the two sorts must stay the same.
            Dim drTables() As DataRow = Reports_Tables_DT.Select("ReportId=" & lngReportId & " AND ReportSection='DS'", "TableSrNo")
            For intTable As Integer = 0 To drTables.Length - 1
                strProgress = "CREATING TABLE " & (intTable + 1) & " OF " & drTables.Length
                UpdateProgressBar(intTable, drTables.Length, objBackgroundWorker)
                ' Each table gets a new builder with no formula table and no page-count template.
                Dim objItextSharp As New clsiTextSharpClass(lngReportId, "DS", objWriter, objDocument, strDisplayFormat, objBackgroundWorker, Nothing, Nothing)
                ' The table type decides the data: "Formula" gives the table's formula controls,
                ' and any other type gives tag values over the report window.
                objTables.Add(objItextSharp.CreateTable(intTable, TableDataTable(drTables(intTable)("TableId"), drTables(intTable)("TableType") & "")))
                ' Each table is also kept in objTables, because the workbook export below reads
                ' the built tables again.
                objDocument.Add(objTables.Last)
            Next
            ' iTextSharp will not close a document that has no pages, so a body with no DS tables
            ' gets one blank paragraph.
            If drTables.Length = 0 Then objDocument.Add(New Paragraph(" "))
            objDocument.Close()
        End Using
        ' A missing ReportOutput becomes empty text, which is not "PDF", so it also produces a
        ' workbook. The workbook overwrites the PDF at the same .pdf path.
        If drReport("ReportOutput").ToString.ToUpper <> "PDF" Then
            Using objWorkbook As New XLWorkbook, objStream As New FileStream(pdfPath, FileMode.Create)
                Dim objSheet As IXLWorksheet = objWorkbook.Worksheets.Add("Report")
                ' Each PDF row becomes one sheet row and its cells fill columns from 1. Cells
                ' without a phrase stay blank but still use up their column.
                Dim intRow As Integer = 1
                For Each objTable As PdfPTable In objTables
                    For Each objRow As PdfPRow In objTable.Rows
                        Dim intColumn As Integer = 1
                        For Each objCell As PdfPCell In objRow.GetCells
                            If objCell IsNot Nothing AndAlso objCell.Phrase IsNot Nothing Then objSheet.Cell(intRow, intColumn).Value = objCell.Phrase.Content
                            intColumn += 1
                        Next
                        intRow += 1
                    Next
                    ' One empty sheet row separates consecutive tables.
                    intRow += 1
                Next
                objWorkbook.SaveAs(objStream)
            End Using
        End If
    End Sub

    Private Shared Function Margin(ByVal drReport As DataRow, ByVal strColumn As String, ByVal sngDefault As Single) As Single
        ' Val reads the leading number of the text: "50" gives 50, and text with no leading digits
        ' gives 0.
        Return If(drReport(strColumn) & "" = String.Empty, sngDefault, CSng(Val(drReport(strColumn))))
    End Function

    ''' <summary>
    ''' "Formula" gives the table's FormulaField controls. Any other type gives the values of the
    ''' table's tags (Reports_Tag_DataTable) over the window at intLogInterval seconds: a row per log
    ''' time with a LogDateTime column and a "[TagConfigId]" column per tag, each holding the tag's
    ''' last value at or before that time.
    ''' </summary>
    Public Function TableDataTable(ByVal lngTableId As Long, ByVal strTableType As String) As DataTable
        Dim dtData As New DataTable
        ' For formula tables the result has the controls table's columns and holds only
        ' FormulaField controls whose cell belongs to this table.
        If strTableType = "Formula" Then
            Dim drCells() As DataRow = Reports_Tables_Cells_DT.Select("TableId=" & lngTableId)
            dtData = Reports_Tables_Cells_Controls_DT.Clone
            For Each drControl As DataRow In Reports_Tables_Cells_Controls_DT.Select("ControlType=" & CInt(Control_Type.FormulaField))
                If drCells.Any(Function(c) c("CellId").Equals(drControl("CellId"))) Then dtData.ImportRow(drControl)
            Next
            Return dtData
        End If
        ' The column is added before the null check, so without tag data the result is a single
        ' LogDateTime column with no rows.
        dtData.Columns.Add("LogDateTime", GetType(String))
        If Reports_Tag_DataTable Is Nothing Then Return dtData
        Dim drTags() As DataRow = Reports_Tag_DataTable.Select("TableId=" & lngTableId)
        Dim objSamples As New Dictionary(Of String, List(Of KeyValuePair(Of DateTime, String)))
        ' Grouping by SourceId means each source is read once for all of its tags. Samples from
        ' different sources are merged under their column keys.
        For Each objSource In drTags.GroupBy(Function(t) t("SourceId").ToString)
            For Each objSample In ReadSource(objSource.ToArray)
                If Not objSamples.ContainsKey(objSample.Key) Then objSamples(objSample.Key) = New List(Of KeyValuePair(Of DateTime, String))
                objSamples(objSample.Key).AddRange(objSample.Value)
            Next
        Next
        ' Columns come from the table's tags, not from the samples, so a tag with no samples still
        ' gets an empty column, and tags with the same TagConfigId share one column.
        For Each drTag As DataRow In drTags
            Dim strColumn As String = "[" & drTag("TagConfigId") & "]"
            If Not dtData.Columns.Contains(strColumn) Then dtData.Columns.Add(strColumn, GetType(String))
        Next
        Dim dtFrom As DateTime = CDate(ReportFormDataTable.Rows(0)("FromDateTime")), dtTo As DateTime = CDate(ReportFormDataTable.Rows(0)("ToDateTime"))
        ' A non-positive log interval falls back to 60 seconds.
        Dim intInterval As Integer = If(intLogInterval > 0, intLogInterval, 60)
        Dim dtTime As DateTime = dtFrom
        ' Both ends are included: 00:00 to 01:00 at 60 seconds gives 61 rows.
        While dtTime <= dtTo
            Dim dr As DataRow = dtData.NewRow
            dr("LogDateTime") = TranslateDateTime(dtTime)
            For Each objTag In objSamples
                If Not dtData.Columns.Contains(objTag.Key) Then Continue For
                ' The current time is copied into a local for the lambda below.
                Dim dtAt As DateTime = dtTime
                ' If no sample is at or before the row's time, LastOrDefault yields an empty pair
                ' and the cell stays blank. With samples at 10:00:30 = "5" and 10:02:00 = "7", the
                ' 10:01:00 row gets "5" and the 10:00:00 row gets nothing.
                Dim objLast = objTag.Value.Where(Function(s) s.Key <= dtAt).OrderBy(Function(s) s.Key).LastOrDefault
                If objLast.Value IsNot Nothing Then dr(objTag.Key) = objLast.Value
            Next
            dtData.Rows.Add(dr)
            dtTime = dtTime.AddSeconds(intInterval)
        End While
        Return dtData
    End Function

    ''' <summary>
    ''' The samples of one source's tags, by "[TagConfigId]": a historian through ReadTagValue, a
    ''' SQL or SQL_CSV source from the tag's table (TagGroup, else CSV_Data) with the source's
    ''' DateTimeCol as time and the tag's TagPath as value.
    ''' </summary>
    Private Function ReadSource(ByVal drTags() As DataRow) As Dictionary(Of String, List(Of KeyValuePair(Of DateTime, String)))
        Dim objSamples As New Dictionary(Of String, List(Of KeyValuePair(Of DateTime, String)))
        ' All tags in drTags share one SourceId, so the first tag supplies the source's server,
        ' credentials and columns.
        Dim drSource As DataRow = drTags(0)
        Dim dtFrom As DateTime = CDate(ReportFormDataTable.Rows(0)("FromDateTime")), dtTo As DateTime = CDate(ReportFormDataTable.Rows(0)("ToDateTime"))
        Try
            Select Case drSource("SourceType") & ""
                Case SourceType.PROFICY_HISTORIAN
                    Dim dtTagTable As New DataTable
                    dtTagTable.Columns.Add("TagPath", GetType(String))
                    dtTagTable.Columns.Add("TagConfigId", GetType(Long))
                    For Each drTag As DataRow In drTags
                        dtTagTable.Rows.Add(drTag("TagPath"), drTag("TagConfigId"))
                    Next
                    Dim objHistorian As New clsPROFICY_HISTORIAN_API
                    ' The returned handle identifies this connection for ReadTagValue.
                    Dim intHandle As Integer = objHistorian.ConnectPROFICY_HISTORIANServer(drSource("SourceServer") & "", drSource("SourceUserName") & "", drSource("SourcePassword") & "", False)
                    ' The historian is asked for the report window as translated text, at the same
                    ' interval as the rows, defaulting to 60 seconds.
                    Dim dtValues As DataTable = objHistorian.ReadTagValue(dtTagTable, TranslateDateTime(dtFrom), TranslateDateTime(dtTo), If(intLogInterval > 0, intLogInterval, 60), intHandle, "S", Nothing, False)
                    objHistorian.DisConnectPROFICY_HISTORIANServer(drSource("SourceServer") & "", False)
                    If dtValues IsNot Nothing Then
                        For Each dr As DataRow In dtValues.Rows
                            ' A "null" value is stored as Nothing. If that is a tag's latest
                            ' sample at a row's time, the row's cell stays blank even when earlier
                            ' samples had values.
                            AddSample(objSamples, "[" & dr("TagConfigId") & "]", CDate(dr("LogDateTime")), If(dr("Value") & "" = "null", Nothing, dr("Value") & ""))
                        Next
                    End If
                Case SourceType.SQL, SourceType.SQL_CSV
                    Dim strConnection As String = GetSqlconnectionString(drSource("SourceId") & "", False)
                    ' Without a connection string this source contributes no samples.
                    If strConnection = String.Empty Then Exit Select
                    For Each drTag As DataRow In drTags
                        Dim strTable As String = If(drTag("TagGroup") & "" = String.Empty, "CSV_Data", drTag("TagGroup") & "")
                        ' Column and table names are wrapped in brackets. The whole table is read
                        ' and then filtered to the window by the loop below.
                        Dim dtValues As DataTable = GetSQLDataTable("SELECT [" & drSource("DateTimeCol") & "] AS LogDateTime, [" & drTag("TagPath") & "] AS Value FROM [" & strTable & "]", strConnection, False)
                        If dtValues Is Nothing Then Continue For
                        For Each dr As DataRow In dtValues.Rows
                            Dim dtLog As DateTime
                            ' Times are parsed with the invariant culture. Rows whose time does
                            ' not parse, or falls outside the report window, are skipped.
                            If Not DateTime.TryParse(dr("LogDateTime") & "", CultureInfo.InvariantCulture, DateTimeStyles.None, dtLog) OrElse dtLog < dtFrom OrElse dtLog > dtTo Then Continue For
                            AddSample(objSamples, "[" & drTag("TagConfigId") & "]", dtLog, dr("Value") & "")
                        Next
                    Next
            End Select
        Catch ex As Exception
            ' Any failure is logged with the source's alias, and samples gathered before the
            ' failure are still returned.
            WriteErrorLogFile("TableDataTable " & drSource("SourceAlias") & ": " & ex.Message)
        End Try
        Return objSamples
    End Function

    Private Shared Sub AddSample(ByVal objSamples As Dictionary(Of String, List(Of KeyValuePair(Of DateTime, String))), ByVal strColumn As String, ByVal dtTime As DateTime, ByVal strValue As String)
        ' The list for a column is created on its first sample, so samples are kept in the order
        ' they are read.
        If Not objSamples.ContainsKey(strColumn) Then objSamples(strColumn) = New List(Of KeyValuePair(Of DateTime, String))
        objSamples(strColumn).Add(New KeyValuePair(Of DateTime, String)(dtTime, strValue))
    End Sub
End Class

''' <summary>
''' The report generator for application version 1.1.0.0 (CheckApplicationVersion), which the
''' schedule calls with its detail rows' unit, product and interval already in ReportFormDataTable.
''' </summary>
Public Class clsCreateReport_1_1
    Inherits clsCreateReport

    ''' <summary>
    ''' Hands the first three arguments straight to the base CreateReport.
    ''' </summary>
    Public Overloads Sub CreateReport(ByVal lngReportId As Long, ByVal strDisplayFormat As String, ByVal objBackgroundWorker As BackgroundWorker, ByVal blnScheduled As Boolean)
        MyBase.CreateReport(lngReportId, strDisplayFormat, objBackgroundWorker)
    End Sub
End Class
