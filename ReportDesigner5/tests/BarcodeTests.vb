Imports Xunit

Public Class BarcodeTests
    ''' <summary>
    ''' The modules of an image's bars along the row y, one every intModule pixels from x0.
    ''' </summary>
    Private Shared Function Modules(ByVal bmpCode As Bitmap, ByVal intX0 As Integer, ByVal intModule As Integer, ByVal intY As Integer, ByVal intCount As Integer) As String
        ' Each module is sampled at its centre pixel, intX0 + i * intModule + intModule \ 2, and
        ' reads "1" when that pixel is mostly opaque and dark. For example, with intX0 = -2 and
        ' intModule = 4, the samples fall at x = 0, 4, 8 and so on.
        Return String.Concat(Enumerable.Range(0, intCount).Select(Function(i) If(bmpCode.GetPixel(intX0 + i * intModule + intModule \ 2, intY).A > 128 AndAlso bmpCode.GetPixel(intX0 + i * intModule + intModule \ 2, intY).GetBrightness < 0.5, "1", "0")))
    End Function

    <Fact>
    Public Sub CodesBecomeImagesOfTheirWidths()
        Assert.Equal(New Size(256, 232), New Barcodes.Code39().Generate("AB").Size)
        Assert.Equal(New Size(228, 232), New Barcodes.Code128().Generate("AB").Size)
        Assert.Equal(New Size(1100, 440), New Barcodes.EAN13().Generate("400638133393").Size)
    End Sub

    <Fact>
    Public Sub Code128EndsWithTheCheckSymbolAndTheStop()
        Dim bmpCode As Bitmap = New Barcodes.Code128().Generate("AB")
        ' Each module is a line 4 pixels wide centred on its x. Start B, "A", "B", then check symbol (104 + 1 * 33 + 2 * 34) Mod 103 = 102, then stop.
        Assert.Equal("11010010000" & "10100011000" & "10001011000" & "11110101110" & "1100011101011", Modules(bmpCode, -2, 4, 100, 57))
        ' "T" is 52; the check symbol is (104 + 52) Mod 103 = 53.
        Assert.Equal("11010010000" & "11011100010" & "11011101110" & "1100011101011", Modules(New Barcodes.Code128().Generate("T"), -2, 4, 100, 46))
    End Sub

    <Theory>
    <InlineData("400638133393", "1100110")>
    <InlineData("000000000000", "1110010")>
    Public Sub Ean13EndsWithItsCheckDigit(ByVal strCode As String, ByVal strCheckDigitBars As String)
        Dim bmpCode As Bitmap = New Barcodes.EAN13().Generate(strCode)
        ' The first dark pixel on row 100 is the left edge of the start guard. The 1-pixel step
        ' finds it exactly.
        Dim intX0 As Integer = Enumerable.Range(0, 1100).First(Function(x) Modules(bmpCode, x, 1, 100, 1) = "1")
        Assert.Equal("101", Modules(bmpCode, intX0, 10, 100, 3))
        ' The right-hand digit that sits 85 modules in is preceded by 3 + 6 * 7 + 5 + 5 * 7 = 85
        ' modules, counting the start guard, six left digits, the centre guard and five right
        ' digits. That digit is the check digit, which is read together with the end guard "101".
        Assert.Equal(strCheckDigitBars & "101", Modules(bmpCode, intX0 + 85 * 10, 10, 100, 10))
    End Sub

    <Fact>
    Public Sub EachCodeRejectsInputOutsideItsSet()
        Assert.Throws(Of Exception)(Function() New Barcodes.Code128().Generate(""))
        Assert.Throws(Of Exception)(Function() New Barcodes.Code128().Generate("Ä"))
        ' A letter or a 13th digit does not throw. Instead it gives a 1100 x 500 image, which
        ' differs from the 1100 x 440 image of a valid code.
        Assert.Equal(New Size(1100, 500), New Barcodes.EAN13().Generate("12345678901a").Size)
        Assert.Equal(New Size(1100, 500), New Barcodes.EAN13().Generate("1234567890123").Size)
        ' Code39 shows its message box; a timer closes it.
        Dim tmrClose As New Timer With {.Interval = 300}
        ' Each tick closes every open form, so the message box Code39 shows does not block the
        ' test.
        AddHandler tmrClose.Tick, Sub()
                                      For Each frmOpen As Form In Application.OpenForms.Cast(Of Form).ToList
                                          frmOpen.Close()
                                      Next
                                  End Sub
        tmrClose.Start()
        Assert.Null(New Barcodes.Code39().Generate(""))
        Assert.Null(New Barcodes.Code39().Generate("ab"))
        ' The timer is stopped so it cannot close forms after these calls.
        tmrClose.Stop()
    End Sub
End Class
