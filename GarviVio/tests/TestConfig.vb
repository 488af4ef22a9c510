Imports System.IO
Imports GarviVio

''' <summary>
''' A configuration database made from the schema in a new temporary folder, set as the one the
''' program uses.
''' </summary>
Public Module TestConfig
    Public Function CreateConfigDatabase() As String
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), "garvivio-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(strFolder)
        strDBPath = strFolder & Path.DirectorySeparatorChar
        strConfigDBName = "Config.db"
        strDBPassword = String.Empty
        UpdateSQLLiteTabelQuery(File.ReadAllText(Path.Combine(Path.GetDirectoryName(GetType(TestConfig).Assembly.Location), "ConfigDatabase.sql")), strConfigDBName, False)
        Return strFolder
    End Function

    ''' <summary>
    ''' A connection string to a new catalog on the SQL Server stand-in that run-tests.sh starts.
    ''' </summary>
    Public Function StandInConnectionString(ByVal strCatalog As String) As String
        Return "Data Source=127.0.0.1," & SqlServerPort() & ";Initial Catalog=" & strCatalog & ";User ID=sa;password=pw;"
    End Function

    Public Function SqlServerPort() As String
        Return If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "14330")
    End Function

    ''' <summary>
    ''' A report with a page header (company, report name and window), a data-log table of two historian
    ''' tags (TT101, PT101 of the archive HIST1), a summary table and a footer with the page number.
    ''' </summary>
    Public Function DailyLogReport() As String
        Return "INSERT INTO ApplicationSetup (CompanyName, ApplicationName, ESignature) VALUES ('Acme Plant', 'Plant Reporting', '');
INSERT INTO Source_Config (SourceId, SourceAlias, SourceType, SourceServer) VALUES (3, 'Historian', 'PROFICY HISTORIAN', 'HIST1');
INSERT INTO Tag_Configuration VALUES (1, 3, 'TT101', 'TT101', 'TT101', ''), (2, 3, 'PT101', 'PT101', 'PT101', '');
INSERT INTO Reports (ReportId, ReportName, ReportAlias, ReportCode, ReportType, ReportOutput) VALUES (1, 'Daily', 'Daily Log', 'DL1', 'DL', 'PDF');
INSERT INTO Reports_Tables (TableId, ReportId, ReportSection, TableSrNo, TableType) VALUES (1, 1, 'PH', 1, 'STD'), (2, 1, 'DS', 1, 'DAT'), (3, 1, 'PF', 1, 'STD'), (4, 1, 'DS', 2, 'STD');
INSERT INTO Reports_Tables_Cells (CellId, ReportId, TableId, RowNo, ColumnNo, CellWidth) VALUES (1, 1, 1, 0, 0, 1), (2, 1, 1, 0, 1, 1),
 (3, 1, 2, 0, 0, 1), (4, 1, 2, 0, 1, 1), (5, 1, 2, 0, 2, 1), (6, 1, 2, 1, 0, 1), (7, 1, 2, 1, 1, 1), (8, 1, 2, 1, 2, 1), (9, 1, 3, 0, 0, 1),
 (10, 1, 4, 0, 0, 1), (11, 1, 4, 0, 1, 1), (12, 1, 4, 0, 2, 1), (13, 1, 1, 1, 0, 1), (14, 1, 1, 1, 1, 1);
INSERT INTO Reports_Tables_Cells_Controls (ControlId, ReportId, CellId, ControlType, ControlText, ControlFonts, ControlColor) VALUES
 (1, 1, 1, 40, '', 'Arial, 12pt, style=Bold', 'Black'), (2, 1, 2, 340, '', 'Arial, 12pt', 'Black'),
 (3, 1, 3, 380, 'Time', 'Arial, 9pt', 'Black'), (4, 1, 4, 380, 'TT101', 'Arial, 9pt', 'Black'), (5, 1, 5, 380, 'PT101', 'Arial, 9pt', 'Black'),
 (6, 1, 6, 221, '', 'Arial, 9pt', 'Black'), (7, 1, 7, 342, '', 'Arial, 9pt', 'Blue'), (8, 1, 8, 342, '', 'Arial, 9pt', 'Blue'), (9, 1, 9, 300, '', 'Arial, 9pt', 'Black'),
 (10, 1, 10, 364, '', 'Arial, 9pt', 'Black'), (11, 1, 11, 365, '', 'Arial, 9pt', 'Black'), (12, 1, 12, 366, '', 'Arial, 9pt', 'Black'),
 (13, 1, 13, 100, '', 'Arial, 9pt', 'Black'), (14, 1, 14, 381, '', 'Arial, 9pt', 'Black');
INSERT INTO Reports_Tables_Cells_Controls_Tags (ControlTagId, ControlId, ReportId, TagConfigId) VALUES (1, 7, 1, 1), (2, 8, 1, 2), (3, 10, 1, 1), (4, 11, 1, 1), (5, 12, 1, 1);"
    End Function

    ''' <summary>
    ''' The historian archive HIST1 in strFolder: from dtStart (local time) every 2 minutes for
    ''' intMinutes, TT101 rising from 20 by 0.1 a minute, PT101 at 1.5.
    ''' </summary>
    Public Sub WriteArchive(ByVal strFolder As String, ByVal dtStart As Date, ByVal intMinutes As Integer)
        Dim strLines As New List(Of String)
        For intMinute As Integer = 0 To intMinutes Step 2
            Dim strTime As String = TranslateDateTime(dtStart.AddMinutes(intMinute).ToUniversalTime)
            strLines.Add("TT101," & strTime & "," & (20 + intMinute / 10).ToString(Globalization.CultureInfo.InvariantCulture))
            strLines.Add("PT101," & strTime & ",1.5")
        Next
        File.WriteAllLines(Path.Combine(strFolder, "HIST1.csv"), strLines)
    End Sub
End Module
