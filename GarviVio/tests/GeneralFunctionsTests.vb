Imports System.IO
Imports GarviVio
Imports Xunit

''' <summary>
''' Checks shared helpers: date and time text, shift end times, CSV reading, encryption round trips
''' and the two log writers.
''' </summary>
Public Class GeneralFunctionsTests
    <Fact>
    Public Sub DateAndTimeTextsHaveTheFormatsTheQueriesCompare()
        Dim dtTime As New Date(2026, 3, 7, 14, 5, 9)
        Assert.Equal("2026-03-07 14:05:09", TranslateDateTime(dtTime))
        ' A date-only string is accepted as well and comes back with midnight, 00:00:00, filled
        ' in.
        Assert.Equal("2026-03-07 00:00:00", TranslateDateTime("2026-03-07"))
        Assert.Equal("2026-03-07", TranslateDate(dtTime))
        ' The format argument picks the layout: DDMMYYYY joins day 07, month 03 and year 2026 with
        ' no separators to give 07032026.
        Assert.Equal("07032026", TranslateDate(dtTime, "DDMMYYYY"))
        Assert.Equal("032026", TranslateDate(dtTime, "MMYYYY"))
        Assert.Equal("2026", TranslateDate(dtTime, "YYYY"))
        Assert.Equal("14:05:09", TranslateTime("2026-12-01 14:05:09"))
        ' A single quote is doubled, which is the escaping a quoted SQL string literal uses.
        Assert.Equal("it''s", ReplaceStr1("it's"))
    End Sub

    <Fact>
    Public Sub AShiftThatEndsAtOrBeforeItsStartEndsTheNextDay()
        ' Day shift 06:00 to 18:00: the end is later than the start, so no day is added.
        Assert.Equal("2026-12-14 18:00:00", GetShiftEndDate("2026-12-14 06:00:00", "06:00:00", "18:00:00"))
        ' Night shift 18:00 to 06:00: the end is before the start, so one day is added and the
        ' shift ends at 06:00 the next morning.
        Assert.Equal("2026-12-15 06:00:00", GetShiftEndDate("2026-12-14 18:00:00", "18:00:00", "06:00:00"))
        ' Equal start and end times count as a full 24-hour shift, so this one also ends the next
        ' day.
        Assert.Equal("2026-12-15 06:00:00", GetShiftEndDate("2026-12-14 06:00:00", "06:00:00", "06:00:00"))
    End Sub

    <Fact>
    Public Sub CsvFilesReadWithQuotedFieldsAndShortRows()
        Dim strFile As String = Path.GetTempFileName()
        ' After the header come a row with a quoted field that holds the separator and doubled
        ' quotes, a blank line, and a short row with only two fields.
        File.WriteAllText(strFile, "Time;Name;Value" & vbLf & "2026-12-14 10:00:00;""Tank; """"A"""""";1.5" & vbLf & vbLf & "2026-12-14 10:01:00;B" & vbLf)
        Dim dtCSV As DataTable = CSVToDataTable(strFile, ";", 0)
        Assert.Equal({"Time", "Name", "Value"}, dtCSV.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        ' The blank line is skipped, so two data rows remain.
        Assert.Equal(2, dtCSV.Rows.Count)
        Assert.Equal("Tank; ""A""", dtCSV.Rows(0)("Name"))
        Assert.Equal("1.5", dtCSV.Rows(0)("Value"))
        ' A field missing from a short row stays DBNull rather than empty text.
        Assert.Equal(DBNull.Value, dtCSV.Rows(1)("Value"))
        ' A file that does not exist gives Nothing, not an empty table.
        Assert.Null(CSVToDataTable(strFile & ".missing", ";", 0))
    End Sub

    <Fact>
    Public Sub EncryptedValuesDecryptToTheirText()
        Dim strEncrypted As String = clsCryptography.Encrypt("Y")
        Assert.NotEqual("Y", strEncrypted)
        Assert.Equal("Y", clsCryptography.Decrypt(strEncrypted))
        Assert.Equal("Data Source=PLANT01,1500;password=p'w", clsCryptography.Decrypt(clsCryptography.Encrypt("Data Source=PLANT01,1500;password=p'w")))
        ' Text that cannot be decrypted gives an empty string, and no exception escapes.
        Assert.Equal(String.Empty, clsCryptography.Decrypt("N"))
    End Sub

    <Fact>
    Public Sub ScheduleAndXmlLogsKeepEveryEntry()
        ' A unique log name keeps separate runs from reading each other's lines.
        Dim strName As String = "Test" & Guid.NewGuid.ToString("N")
        UpdateScheduleLog("FIRST", strName)
        UpdateScheduleLog("SECOND", strName)
        ' Calls append, so the first call's line stays above the second; each line ends with a
        ' space followed by the message.
        Dim strLines() As String = File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Log", strName & ".txt"))
        Assert.EndsWith(" FIRST", strLines(0))
        Assert.EndsWith(" SECOND", strLines(1))
        WriteErrorLogFileXml("Module", "Source", "Activity", "Connection", "Query", "2026-12-14 10:00:00", strName)
        ' Entries are appended as Log elements under the root of ErrorLog.xml, so the newest entry
        ' is the last one.
        Dim objLog = XDocument.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Log", "ErrorLog.xml")).Root.Elements("Log").Last
        ' Each argument becomes one child element, kept in argument order.
        Assert.Equal({"Module", "Source", "Activity", "Connection", "Query", "2026-12-14 10:00:00", strName}, objLog.Elements.Select(Function(e) e.Value))
    End Sub
End Class
