Imports DranoLor
Imports GarviVio
Imports Xunit

''' <summary>
''' Each test runs against a freshly created config database, because xUnit builds a new instance
''' per test and the constructor seeds it before every test.
''' </summary>
Public Class CopySectionTests
    Public Sub New()
        CreateConfigDatabase()
        ' The seed gives report 1 two PH tables (1, 2) and one DS table (3). Table 2 holds cells 2
        ' and 3, cell 3 holds control 2, and control 2 has one tag with two graph rows. The
        ' doubled quote in 'it''s' is SQL escaping, so the stored text is it's.
        Assert.Equal(1, UpdateSQLLiteTabelQuery("INSERT INTO Reports (ReportId, ReportName) VALUES (1, 'Source'), (2, 'Target');
INSERT INTO Reports_Tables (TableId, ReportId, ReportSection, TableSrNo, TableType) VALUES (1, 1, 'PH', 1, 'STD'), (2, 1, 'PH', 2, 'STD'), (3, 1, 'DS', 1, 'DAT');
INSERT INTO Reports_Tables_Cells (CellId, ReportId, TableId, RowNo, ColumnNo) VALUES (1, 1, 1, 0, 0), (2, 1, 2, 0, 0), (3, 1, 2, 0, 1), (4, 1, 3, 0, 0);
INSERT INTO Reports_Tables_Cells_Controls (ControlId, ReportId, CellId, ControlType, ControlText) VALUES (1, 1, 1, 380, 'Title'), (2, 1, 3, 120, 'Trend'), (3, 1, 4, 342, '');
INSERT INTO Reports_Tables_Cells_Controls_Tags (ControlTagId, ControlId, ReportId, TagConfigId, ControlText) VALUES (1, 2, 1, 5, 'it''s');
INSERT INTO Reports_Tables_Cells_Controls_Tags_Graph (GraphTagId, ControlTagId, ReportId, TagConfigId, Series_Title) VALUES (1, 1, 1, 5, 'TT101'), (2, 1, 1, 6, 'PT101');", strConfigDBName, False))
    End Sub

    ''' <summary>
    ''' Each row is flattened to its values joined by "|", so a row with TableId 4 and TableSrNo 1
    ''' compares as "4|1".
    ''' </summary>
    Private Function Rows(ByVal strQuery As String) As String()
        Return GetSQLiteDataTable(strQuery, strConfigDBName, False).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)).ToArray
    End Function

    <Fact>
    Public Sub ASectionIsCopiedWithEachChildPointingAtItsCopiedParent()
        Assert.True(New CopySection().CopyReportSections(1, 2, "PH"))
        ' The new ids follow the highest existing ones: source tables 1 and 2 become 4 and 5, and
        ' each keeps its TableSrNo. DS table 3 is not copied.
        Assert.Equal({"4|1", "5|2"}, Rows("SELECT TableId, TableSrNo FROM Reports_Tables WHERE ReportId = 2 ORDER BY TableSrNo"))
        ' Cells 1, 2 and 3 become 5, 6 and 7. Cell 5 points at new table 4, and cells 6 and 7
        ' point at new table 5. Cell 4, which belongs to the DS table, is left out.
        Assert.Equal({"5|4|0", "6|5|0", "7|5|1"}, Rows("SELECT CellId, TableId, ColumnNo FROM Reports_Tables_Cells WHERE ReportId = 2 ORDER BY CellId"))
        ' Control 1 in cell 1 becomes control 4 in cell 5, and control 2 in cell 3 becomes control
        ' 5 in cell 7.
        Assert.Equal({"4|5|Title", "5|7|Trend"}, Rows("SELECT ControlId, CellId, ControlText FROM Reports_Tables_Cells_Controls WHERE ReportId = 2 ORDER BY ControlId"))
        Assert.Equal({"2|5|5|it's"}, Rows("SELECT ControlTagId, ControlId, TagConfigId, ControlText FROM Reports_Tables_Cells_Controls_Tags WHERE ReportId = 2"))
        ' Both graph rows are repointed at copied tag 2, and their TagConfigIds and titles are
        ' kept.
        Assert.Equal({"2|5|TT101", "2|6|PT101"}, Rows("SELECT ControlTagId, TagConfigId, Series_Title FROM Reports_Tables_Cells_Controls_Tags_Graph WHERE ReportId = 2 ORDER BY GraphTagId"))
        ' The source report still has its three tables, so copying does not move or delete them.
        Assert.Equal(3, Rows("SELECT * FROM Reports_Tables WHERE ReportId = 1").Length)
    End Sub
End Class
