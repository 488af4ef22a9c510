Imports System.IO

''' <summary>
''' File helpers of the report schedule and the CSV import.
''' </summary>
Public Module modReportFunctions
    ''' <summary>
    ''' Reads a delimited file into a table of text columns named by the header row intHeaderRow.
    ''' Quoted fields may hold the separator and doubled quotes; a short row leaves its last columns
    ''' empty. Returns Nothing when the file can't be read.
    ''' </summary>
    Public Function CSVToDataTable(ByVal strFilePath As String, ByVal strSeparator As String, ByVal intHeaderRow As Integer) As DataTable
        Try
            Dim strLines() As String = File.ReadAllLines(strFilePath)
            Dim dtCSV As New DataTable
            For Each strColumn As String In SplitCSVLine(strLines(intHeaderRow), strSeparator)
                dtCSV.Columns.Add(strColumn.Trim, GetType(String))
            Next
            For intLine As Integer = intHeaderRow + 1 To strLines.Length - 1
                If strLines(intLine).Trim = String.Empty Then Continue For
                Dim strValues As List(Of String) = SplitCSVLine(strLines(intLine), strSeparator)
                Dim dr As DataRow = dtCSV.NewRow
                For intColumn As Integer = 0 To Math.Min(strValues.Count, dtCSV.Columns.Count) - 1
                    dr(intColumn) = strValues(intColumn)
                Next
                dtCSV.Rows.Add(dr)
            Next
            Return dtCSV
        Catch ex As Exception
            WriteErrorLogFile("CSVToDataTable: " & ex.Message)
            Return Nothing
        End Try
    End Function

    Private Function SplitCSVLine(ByVal strLine As String, ByVal strSeparator As String) As List(Of String)
        Dim strValues As New List(Of String)
        Dim objValue As New Text.StringBuilder
        Dim blnQuoted As Boolean = False
        Dim intIndex As Integer = 0
        While intIndex < strLine.Length
            If strLine(intIndex) = """"c Then
                If blnQuoted AndAlso intIndex + 1 < strLine.Length AndAlso strLine(intIndex + 1) = """"c Then
                    objValue.Append(""""c)
                    intIndex += 1
                Else
                    blnQuoted = Not blnQuoted
                End If
            ElseIf Not blnQuoted AndAlso String.CompareOrdinal(strLine, intIndex, strSeparator, 0, strSeparator.Length) = 0 Then
                strValues.Add(objValue.ToString)
                objValue.Clear()
                intIndex += strSeparator.Length - 1
            Else
                objValue.Append(strLine(intIndex))
            End If
            intIndex += 1
        End While
        strValues.Add(objValue.ToString)
        Return strValues
    End Function

    ''' <summary>
    ''' The file name a generated report is saved under in strFolderPath: the report name, its
    ''' unit and the start of its window, e.g. "Folder\Daily_U1_20261214_060000.pdf".
    ''' </summary>
    Public Function SaveFile(ByVal strFolderPath As String) As String
        Dim strName As String = ReportFormDataTable.Rows(0)("ReportName") & ""
        For Each strColumn As String In {"Sub_Unit_Name", "Unit_Name", "ShiftName"}
            If ReportFormDataTable.Rows(0)(strColumn) & "" <> String.Empty Then strName &= "_" & ReportFormDataTable.Rows(0)(strColumn)
        Next
        strName &= "_" & CDate(ReportFormDataTable.Rows(0)("FromDateTime")).ToString("yyyyMMdd_HHmmss") & ".pdf"
        For Each chrInvalid As Char In Path.GetInvalidFileNameChars
            strName = strName.Replace(chrInvalid, "_"c)
        Next
        Return strFolderPath.TrimEnd("\"c, "/"c) & "\" & strName
    End Function

    ''' <summary>
    ''' The end of a shift that starts at strShiftFromDateTime: the same date at strToTime, or the
    ''' next day when strToTime is at or before strFromTime.
    ''' </summary>
    Public Function GetShiftEndDate(ByVal strShiftFromDateTime As String, ByVal strFromTime As String, ByVal strToTime As String) As String
        Dim dtEnd As Date = CDate(TranslateDate(strShiftFromDateTime) & " " & strToTime)
        If CDate(strToTime).TimeOfDay <= CDate(strFromTime).TimeOfDay Then dtEnd = dtEnd.AddDays(1)
        Return TranslateDateTime(dtEnd)
    End Function

    ''' <summary>
    ''' Ends running Acrobat reader processes so a report file is not held open.
    ''' </summary>
    Public Sub KillAcrobat()
        For Each strName As String In {"AcroRd32", "Acrobat"}
            For Each objProcess As Process In Process.GetProcessesByName(strName)
                Try
                    objProcess.Kill()
                Catch ex As Exception
                    WriteErrorLogFile("KillAcrobat: " & ex.Message)
                End Try
            Next
        Next
    End Sub
End Module
