Imports System.IO
Imports Xunit

Partial Public Class ReportTableTests
    ''' <summary>
    ''' A logged table: LogDateTime from 10:00:00, one row a second, and a "[name]" column per
    ''' entry of strColumns, each row's values given as one text per column separated by "|".
    ''' </summary>
    Private Shared Function LogTable(ByVal strColumns() As String, ParamArray strRows() As String) As DataTable
        Dim dtLog As New DataTable
        dtLog.Columns.Add("LogDateTime", GetType(DateTime))
        For Each strColumn As String In strColumns
            dtLog.Columns.Add("[" & strColumn & "]", GetType(String))
        Next
        For intRow As Integer = 0 To strRows.Length - 1
            Dim objValues As New List(Of Object) From {New DateTime(2026, 12, 14, 10, 0, 0).AddSeconds(intRow)}
            objValues.AddRange(strRows(intRow).Split("|"c))
            dtLog.Rows.Add(objValues.ToArray)
        Next
        Return dtLog
    End Function

    ''' <summary>
    ''' Each row as its second of the minute and its values, e.g. "2:B".
    ''' </summary>
    Private Shared Function Rows(ByVal dtTable As DataTable) As String()
        Return dtTable.Rows.Cast(Of DataRow).Select(Function(r) CDate(r("LogDateTime")).Second & ":" & String.Join("|", r.ItemArray.Skip(1))).ToArray
    End Function

    <Fact>
    Public Sub RecipeChangesAreTakenAtTheIntervalAfterEachChange()
        Dim dtLog As DataTable = LogTable({"Recipe"}, "A", "A", "A", "B", "B", "B", "C", "C")
        Assert.Equal({"2:A", "5:B"}, Rows(TorreNia.GetRecipeRecords(dtLog.Copy, "[Recipe]", "2")))
        Assert.Equal({"2:A"}, Rows(TorreNia.GetRecipeRecords(dtLog.Copy, "[Recipe]", "2|'A','C'")))
        Dim dtNone As DataTable = TorreNia.GetRecipeRecords(dtLog.Copy, "[Recipe]", "2|'D'")
        Assert.Empty(Rows(dtNone))
        Assert.Equal("[Recipe]", dtNone.Columns(1).ColumnName)
        Assert.Empty(Rows(TorreNia.GetRecipeRecords(dtLog.Copy, "[Recipe]", "9")))
        Assert.Null(TorreNia.GetRecipeRecords(dtLog.Clone, "[Recipe]", "2"))
    End Sub
End Class
