Imports System.IO
Imports ReportDesigner5

Partial Module Program
    ''' <summary>
    ''' Barcode images saved to the folder, then a grouped report previewed in two copies (or sent
    ''' to the printer named after "designer"), then a grid whose rows can be dragged by their headers.
    ''' </summary>
    Private Sub Designer(ByVal strFolder As String, ByVal strPrinter As String)
        ' Each anonymous entry pairs a file name with an image already generated from its text;
        ' the EAN13 entry is given 12 digits.
        For Each objCode In {New With {.Name = "code39", .Image = New Barcodes.Code39().Generate("AB")},
                             New With {.Name = "code128", .Image = New Barcodes.Code128().Generate("AB")},
                             New With {.Name = "ean13", .Image = New Barcodes.EAN13().Generate("400638133393")}}
            ' The image is written under a .png name in the per-run folder, then its pixel size
            ' and path are echoed.
            objCode.Image.Save(Path.Combine(strFolder, objCode.Name & ".png"))
            Console.WriteLine(objCode.Name & ": " & objCode.Image.Width & " x " & objCode.Image.Height & " px, " & Path.Combine(strFolder, objCode.Name & ".png"))
        Next
        Dim dtData As New DataTable
        dtData.Columns.Add("Area", GetType(String))
        dtData.Columns.Add("Tag", GetType(String))
        dtData.Columns.Add("Value", GetType(Double))
        For intRow As Integer = 1 To 12
            ' Row n takes area n Mod 3, tag TAG(13 - n) and value 1.5 n: row 1 is Boiler, TAG12,
            ' 1.5.
            dtData.Rows.Add({"Utilities", "Boiler", "Packing"}(intRow Mod 3), "TAG" & (13 - intRow).ToString("00"), intRow * 1.5)
        Next
        ' Two copies of a 700 by 1000 report; the seven sections below follow the same order as in
        ' the print tests, with colours added.
        Dim objReport As New Report With {.DataSource = dtData, .h = 1000, .w = 700, .Copies = 2}
        For Each objSection In {New Section With {.h = 30, .BC_color = New OneColorFill With {.clor1 = Color.LightSteelBlue}},
                                New Section With {.SectionType = SecType.Footer, .h = 24},
                                New Section With {.GrpOn = "Area", .SortOn = "Area", .h = 24, .BC_color = New OneColorFill With {.clor1 = Color.LightGray}},
                                New Section With {.SectionType = SecType.Detail, .SortOn = "Tag", .h = 20, .BC_color = New OneColorFill With {.clor1 = Color.White}, .ABC_color = New OneColorFill With {.clor1 = Color.AliceBlue}},
                                New Section With {.h = 8},
                                New Section With {.SectionType = SecType.Footer, .h = 24},
                                New Section With {.h = 30, .BC_color = New OneColorFill With {.FillMode = OneColorFill.Fill_Mode.Two_Color, .clor1 = Color.White, .clor2 = Color.SteelBlue}}}
            objReport.sections.Add(objSection)
        Next
        Dim objPrint As New PrintReport(Nothing, objReport)
        ' EndPrint reports each finished page number on the console.
        AddHandler objPrint.EndPrint, Sub(ByRef g As Graphics, e As Printing.PrintPageEventArgs, intPage As Integer) Console.WriteLine("printed page " & intPage)
        ' The first argument is True only when no printer name was given; the name itself is
        ' passed either way.
        objPrint.Print(strPrinter = String.Empty, strPrinter)
        ' The grid is unbound, so Rows.Add is allowed, which a data-bound grid would refuse.
        Dim objGrid As New BetterDataGridView With {.Dock = DockStyle.Fill, .AllowUserToOrderRows = True, .AllowDrop = True, .DataSource = Nothing}
        objGrid.Columns.Add("Tag", "Tag")
        For Each dr As DataRow In dtData.Rows
            objGrid.Rows.Add(dr("Tag"))
        Next
        Dim frmGrid As New Form With {.Text = "Drag a row by its header", .Width = 300, .Height = 400}
        frmGrid.Controls.Add(objGrid)
        ' Application.Run blocks until the form is closed, so Designer returns only then.
        Application.Run(frmGrid)
    End Sub
End Module
