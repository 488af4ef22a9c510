''' <summary>
''' Draws barcodes as bitmaps in three symbologies, each a nested class with its own Generate. Each
''' Generate checks the input text, turns it into a row of bar and space modules, and paints one
''' black module for each set bit. Code39 and Code128 draw 1-unit lines through a 4x scale
''' transform, so each module is 4 pixels wide and 232 pixels tall. EAN13 fills 10-pixel rectangles
''' and also draws the readable digits. Code128 and EAN13 build their pattern tables in the
''' constructor, so one instance can serve many calls; Code39 keeps its table as a constant string.
''' </summary>
Public Class Barcodes
    Public Class Code39
        Public Function Generate(ByVal Code As String) As Image
            ' Position in this string is the symbol value, which selects the 5-digit slice of
            ' strCodes. The match is case-sensitive, so lower-case letters are rejected.
            Dim strChars As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ-. $/+%"
            ' Holds one 5-digit decimal number per symbol at offset index*5, in the order of
            ' strChars with the appended * last. The low 16 bits of each number give the symbol's
            ' bar layout.
            Const strCodes As String = _
                "4191459566472786097041902596264733841710595784729059950476" & _
                "6261066445906029848010432465996247674446026004647758610904" & _
                "4686603224803443918601304784244770580303652658282357585809" & _
                "0365863556658042365383495434978353624150635770"
            Dim bmpImage As Bitmap
            Dim grPicture As Graphics
            Dim numXpos As Integer
            Dim numCycle As Integer
            Dim intI As Integer
            Dim pen As Pen
            Dim font As Font
            Dim brush As SolidBrush
            Dim outputPosX As Single
            Dim outputPosY As Single
            Dim stringFormat As StringFormat
            Dim scaleFact As Single
            Dim ImageWidth As Integer
            Dim ImageHeight As Integer

            ' Empty input shows a message box and returns Nothing instead of throwing, so callers
            ' must check for Nothing.
            If Code = "" Then
                MessageBox.Show("Incorrect code", "Error")
                Return Nothing
            End If

            '1. Controls if the code contains only the followers of chars
            For intI = 0 To Code.Length - 1
                ' An * in the input fails here, because it joins strChars only after this check;
                ' callers cannot supply their own start or stop characters.
                If (strChars.IndexOf(Code.Substring(intI, 1)) = -1) Then
                    MessageBox.Show("Incorrect code", "Error")
                    Return Nothing
                End If
            Next

            '2. Adds the starting and stopping chars
            Code = "*" & Code & "*"
            ' Appended after validation so the lookup below can find the * start/stop symbol.
            strChars += "*"

            '3. Definition of the graphic (picture) to represent the bar code
            'for 1 char: 16 bars
            'so: 16 * number of chars...
            scaleFact = 4

            ' Width in pixels is symbols x 16 modules x scale. For example, "AB" becomes "*AB*",
            ' giving 4 x 16 x 4 = 256 pixels; the height of 58 units becomes 232 pixels.
            ImageWidth = Code.Length * 16 * scaleFact
            ImageHeight = 58 * scaleFact

            bmpImage = New Bitmap(ImageWidth, ImageHeight)
            grPicture = Graphics.FromImage(bmpImage)
            ' All later coordinates are in unscaled units, so a 1-unit line becomes a 4-pixel bar.
            grPicture.ScaleTransform(scaleFact, scaleFact)

            pen = New Pen(Color.Black, 1)

            'Fonts
            font = New Font("Arial", 8)
            brush = New SolidBrush(Color.Black)
            outputPosX = (Code.Length * 16) / 3
            outputPosY = 42
            stringFormat = New StringFormat
            stringFormat.FormatFlags = StringFormatFlags.NoWrap

            '4. Writes the bar code
            For intI = 0 To Code.Length - 1
                Try
                    ' Val reads the 5-digit slice as a number, and any leading zeros simply drop
                    ' out.
                    numCycle = Val(strCodes.Substring(strChars.IndexOf(Code.Substring(intI, 1)) * 5, 5))

                    ' A slice that reads as zero is drawn with this fixed pattern value rather
                    ' than as 16 blank modules.
                    If numCycle = 0 Then numCycle = 36538

                    ' Walks bits 15 down to 0, so the leftmost module is bit 15. For example,
                    ' 40960 = 2^15 + 2^13 puts bars at the first and third of the symbol's 16
                    ' positions.
                    For intJ As Short = 15 To 0 Step -1
                        If (numCycle >= 2 ^ intJ) Then
                            'Black
                            grPicture.DrawLine(pen, numXpos, 0, numXpos, 58)
                            ' Subtracting the bit just drawn keeps the remainder below 2^intJ, so
                            ' each later comparison tests exactly the next lower bit.
                            numCycle -= 2 ^ intJ
                        End If
                        ' Advances for bars and spaces alike, so every symbol takes exactly 16
                        ' units.
                        numXpos += 1
                    Next
                Catch
                End Try
            Next

            ' Only the drawing tools are released; the bitmap goes to the caller.
            grPicture.Dispose()
            pen.Dispose()
            font.Dispose()
            brush.Dispose()
            stringFormat.Dispose()
            Return bmpImage

        End Function
    End Class
    Public Class Code128
        ''' <summary>
        ''' Module patterns indexed by symbol value: 0 to 102 are data symbols, 103 to 105 are start
        ''' codes, and 106 is the 13-module stop pattern. Each 1 is a bar module and each 0 a space.
        ''' </summary>
        Dim bitsCode As New ArrayList


        ''' <summary>
        ''' Fills bitsCode in value order, because Generate uses the list position as the symbol
        ''' value; the order must not change.
        ''' </summary>
        Public Sub New()
            bitsCode.Add("11011001100")
            bitsCode.Add("11001101100")
            bitsCode.Add("11001100110")
            bitsCode.Add("10010011000")
            bitsCode.Add("10010001100")
            bitsCode.Add("10001001100")
            bitsCode.Add("10011001000")
            bitsCode.Add("10011000100")
            bitsCode.Add("10001100100")
            bitsCode.Add("11001001000")
            bitsCode.Add("11001000100")
            bitsCode.Add("11000100100")
            bitsCode.Add("10110011100")
            bitsCode.Add("10011011100")
            bitsCode.Add("10011001110")
            bitsCode.Add("10111001100")
            bitsCode.Add("10011101100")
            bitsCode.Add("10011100110")
            bitsCode.Add("11001110010")
            bitsCode.Add("11001011100")
            bitsCode.Add("11001001110")
            bitsCode.Add("11011100100")
            bitsCode.Add("11001110100")
            bitsCode.Add("11101101110")
            bitsCode.Add("11101001100")
            bitsCode.Add("11100101100")
            bitsCode.Add("11100100110")
            bitsCode.Add("11101100100")
            bitsCode.Add("11100110100")
            bitsCode.Add("11100110010")
            bitsCode.Add("11011011000")
            bitsCode.Add("11011000110")
            bitsCode.Add("11000110110")
            bitsCode.Add("10100011000")
            bitsCode.Add("10001011000")
            bitsCode.Add("10001000110")
            bitsCode.Add("10110001000")
            bitsCode.Add("10001101000")
            bitsCode.Add("10001100010")
            bitsCode.Add("11010001000")
            bitsCode.Add("11000101000")
            bitsCode.Add("11000100010")
            bitsCode.Add("10110111000")
            bitsCode.Add("10110001110")
            bitsCode.Add("10001101110")
            bitsCode.Add("10111011000")
            bitsCode.Add("10111000110")
            bitsCode.Add("10001110110")
            bitsCode.Add("11101110110")
            bitsCode.Add("11010001110")
            bitsCode.Add("11000101110")
            bitsCode.Add("11011101000")
            bitsCode.Add("11011100010")
            bitsCode.Add("11011101110")
            bitsCode.Add("11101011000")
            bitsCode.Add("11101000110")
            bitsCode.Add("11100010110")
            bitsCode.Add("11101101000")
            bitsCode.Add("11101100010")
            bitsCode.Add("11100011010")
            bitsCode.Add("11101111010")
            bitsCode.Add("11001000010")
            bitsCode.Add("11110001010")
            bitsCode.Add("10100110000")
            bitsCode.Add("10100001100")
            bitsCode.Add("10010110000")
            bitsCode.Add("10010000110")
            bitsCode.Add("10000101100")
            bitsCode.Add("10000100110")
            bitsCode.Add("10110010000")
            bitsCode.Add("10110000100")
            bitsCode.Add("10011010000")
            bitsCode.Add("10011000010")
            bitsCode.Add("10000110100")
            bitsCode.Add("10000110010")
            bitsCode.Add("11000010010")
            bitsCode.Add("11001010000")
            bitsCode.Add("11110111010")
            bitsCode.Add("11000010100")
            bitsCode.Add("10001111010")
            bitsCode.Add("10100111100")
            bitsCode.Add("10010111100")
            bitsCode.Add("10010011110")
            bitsCode.Add("10111100100")
            bitsCode.Add("10011110100")
            bitsCode.Add("10011110010")
            bitsCode.Add("11110100100")
            bitsCode.Add("11110010100")
            bitsCode.Add("11110010010")
            bitsCode.Add("11011011110")
            bitsCode.Add("11011110110")
            bitsCode.Add("11110110110")
            bitsCode.Add("10101111000")
            bitsCode.Add("10100011110")
            bitsCode.Add("10001011110")
            bitsCode.Add("10111101000")
            bitsCode.Add("10111100010")
            bitsCode.Add("11110101000")
            bitsCode.Add("11110100010")
            bitsCode.Add("10111011110")
            bitsCode.Add("10111101110")
            bitsCode.Add("11101011110")
            bitsCode.Add("11110101110")
            bitsCode.Add("11010000100")
            bitsCode.Add("11010010000")
            bitsCode.Add("11010011100")
            bitsCode.Add("1100011101011")
        End Sub


        ''' <summary>
        ''' Encodes each character as the pattern at its offset in strChars, then adds the mod-103
        ''' check symbol and the stop pattern. It paints one 4-pixel line per 1 bit and throws on
        ''' empty input or any character outside strChars.
        ''' </summary>
        Public Function Generate(ByVal Code As String) As Image
            ' Each character's offset equals its symbol value, i.e. its ASCII code minus 32, from
            ' space (0) to tilde (94).
            Const strChars As String = " !""#$%&'()*+,-./0123456789:;<=>?@ABCDEFGHIJKLMNOPQRSTUVWXYZ[\]^_`abcdefghijklmnopqrstuvwxyz{|}~"
            Dim strBinaryCode As String
            Dim bmpImage As Bitmap
            Dim grPicture As Graphics
            Dim numXPos As Integer
            Dim intControlCode As Integer
            Dim intI As Integer
            Dim pen As Pen
            Dim font As Font
            Dim brush As SolidBrush
            Dim outputPosX As Single
            Dim stringFormat As StringFormat
            Dim scaleFact As Single
            Dim ImageWidth As Integer
            Dim ImageHeight As Integer

            'Quick controls
            If Code = "" Then Throw New Exception("Le code est incorrect")

            ' Every barcode starts with the value-104 start symbol, which also seeds the checksum
            ' below.
            strBinaryCode = bitsCode(104)
            For intI = 0 To Code.Length - 1
                If (strChars.IndexOf(Code.Substring(intI, 1)) = -1) Then Throw New Exception("Le code est incorrect")
                ' Builds the weighted sum: each value times its 1-based position.
                intControlCode += (intI + 1) * strChars.IndexOf(Code.Substring(intI, 1))
                strBinaryCode &= bitsCode(strChars.IndexOf(Code.Substring(intI, 1)))
            Next

            'Writes the keycode and returns to zero
            intControlCode += 104
            ' Worked example for "AB": A is 33 and B is 34, so 1*33 + 2*34 + 104 = 205, and 205
            ' Mod 103 = 102, which selects bitsCode(102).
            intControlCode = intControlCode Mod 103
            strBinaryCode &= bitsCode(intControlCode)

            'Stop
            strBinaryCode &= bitsCode(106)

            'Définition du dessin
            'Broad: 4 bars
            'IN with nentree with the number of characters to encoder...
            scaleFact = 4

            ' Width is one pixel per module times the scale: 11 start + 11 per character + 11
            ' check + 13 stop. So "AB" gives 57 modules and 228 pixels.
            ImageWidth = strBinaryCode.Length * scaleFact
            ImageHeight = 58 * scaleFact

            bmpImage = New Bitmap(ImageWidth, ImageHeight)
            grPicture = Graphics.FromImage(bmpImage)
            ' Later coordinates are unscaled, so each 1-unit line is 4 pixels wide and 58 units
            ' tall.
            grPicture.ScaleTransform(scaleFact, scaleFact)

            'Définition des outils
            pen = New Pen(Color.Black, 1)


            'Fonts
            font = New Font("Arial", 8)
            brush = New SolidBrush(Color.Black)
            outputPosX = 42
            stringFormat = New StringFormat
            stringFormat.FormatFlags = StringFormatFlags.NoWrap

            stringFormat.Alignment = StringAlignment.Center

            '3. Writes the bar code
            For intI = 0 To strBinaryCode.Length - 1
                Try
                    'Writes the bar (only to 1, 1 assuming that they are edgehaving)
                    If (strBinaryCode(intI) = "1") Then
                        '(xD1; yD1; xD2; yD2) = Coordinates where to begin and finish to draw the line
                        ' xD1 strated will thus be assumed that they are equal for xD2...
                        grPicture.DrawLine(pen, numXPos, 0, numXPos, 58)
                    End If
                    'The position advance of a pixel to draw
                    numXPos += 1
                Catch
                End Try
            Next
            ' The finished bitmap stays undisposed for the caller.
            grPicture.Dispose()
            pen.Dispose()
            font.Dispose()
            brush.Dispose()
            stringFormat.Dispose()

            Return bmpImage

        End Function
    End Class
    Public Class EAN13
        ''' <summary>
        ''' Ten entries indexed by digit, each holding four strings. [0] and [1] are the two
        ''' 7-module left-half encodings and [2] is the right-half encoding. [3] is a 6-character
        ''' selector that, for the first digit, says which left set each of digits 2 to 7 uses.
        ''' </summary>
        Dim bitsCode As New ArrayList

        ''' <summary>
        ''' Row order must match the digit value, because getBits indexes bitsCode directly by
        ''' digit.
        ''' </summary>
        Public Sub New()
            bitsCode.Add(New String() {"0001101", "0100111", "1110010", "000000"})
            bitsCode.Add(New String() {"0011001", "0110011", "1100110", "001011"})
            bitsCode.Add(New String() {"0010011", "0011011", "1101100", "001101"})
            bitsCode.Add(New String() {"0111101", "0100001", "1000010", "001110"})
            bitsCode.Add(New String() {"0100011", "0011101", "1011100", "010011"})
            bitsCode.Add(New String() {"0110001", "0111001", "1001110", "011001"})
            bitsCode.Add(New String() {"0101111", "0000101", "1010000", "011100"})
            bitsCode.Add(New String() {"0111011", "0010001", "1000100", "010101"})
            bitsCode.Add(New String() {"0110111", "0001001", "1001000", "010110"})
            bitsCode.Add(New String() {"0001011", "0010111", "1110100", "011010"})
        End Sub


        ''' <summary>
        ''' Left-pads Code with zeros to 12 digits, computes the check digit, and converts all 13
        ''' digits to 95 modules with getBits. It then paints 10-pixel bars and the digits on a
        ''' 1100x440 bitmap. Invalid input does not throw; it returns a 1100x500 image showing a red
        ''' message.
        ''' </summary>
        Public Function Generate(ByVal Code As String) As Image
            Dim bCode() As Byte
            Dim bBare() As Byte
            Dim I As Integer
            Dim intOdd As Integer = 0
            Dim intPaired As Integer = 0
            ' An empty string pads to twelve zeros and is accepted. Input longer than 12 is left
            ' unchanged and fails the length test below.
            While Code.Length < 12
                Code = "0" & Code
            End While
            ' Only the digits 0 to 9 pass: no sign, space, separator or exponent.
            If Code.Length <> 12 Or Not Long.TryParse(Code, Globalization.NumberStyles.None, Globalization.CultureInfo.InvariantCulture, 0) Then


                ' The error path returns a drawn bitmap rather than Nothing, so the message
                ' appears wherever the barcode would.
                Dim codebmp As New Bitmap(1100, 500)
                Dim codegraph As Graphics = Graphics.FromImage(codebmp)
                codegraph.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
                codegraph.Clear(Color.White)

                Dim sf3 As New StringFormat()
                sf3.Alignment = StringAlignment.Center
                sf3.LineAlignment = StringAlignment.Center
                Using fntMessage As New Font("Arial", 24)
                    codegraph.DrawString("Code must be of 12 digits", fntMessage, Brushes.Red, New System.Drawing.Rectangle(0, 0, 1100, 500), sf3)
                End Using
                sf3.Dispose()
                codegraph.Dispose()
                Return codebmp

            End If
            'On range le code dans un tableau de bytes
            bCode = New Byte(12) {}
            ' Digits at positions 0, 2, 4 ... add to intOdd with weight 1; those at 1, 3, 5 ...
            ' add to intPaired and are later weighted 3.
            For I = 0 To 11
                bCode(I) = CByte(CInt(Code.Substring(I, 1)))

                If I Mod 2 = 1 Then
                    intPaired += (bCode(I))
                Else
                    intOdd += (bCode(I))
                End If
            Next

            'Calcule du code clef
            I = (intOdd + intPaired * 3) Mod 10
            ' The check digit is (10 - sum Mod 10) Mod 10. For example, with 400638133393:
            ' 4+0+3+1+3+9 = 20, plus (0+6+8+3+3+3) x 3 = 69, gives 89; the remainder is 9, so the
            ' check digit is 1.
            If I = 0 Then
                bCode(12) = 0
            Else
                bCode(12) = CByte(10 - I)
            End If

            'On transcrit le code en bits
            bBare = getBits(bCode)

            '//Création du bitmap//

            'Fonts
            Dim fnt As New Font("times new roman", 130, FontStyle.Regular, GraphicsUnit.Pixel)

            'Bitmap
            Dim bmp As New Bitmap(1100, 440)

            'Graphics
            Dim grfx As Graphics = Graphics.FromImage(bmp)
            grfx.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias 'Méthode de rendu de texte
            grfx.SmoothingMode = Drawing.Drawing2D.SmoothingMode.HighQuality 'Méthode de rendu général

            'Nettoyage
            grfx.Clear(Color.White)

            'On dessine les chiffres
            grfx.DrawString(Code.Substring(0, 1), fnt, Brushes.Black, 2, 300)
            ' From here intOdd is reused as the running x position in pixels, starting just after
            ' the first digit's text; the Single width is rounded to Integer.
            intOdd = grfx.MeasureString(Code.Substring(0, 1), fnt).Width

            ' Every module is 10 pixels wide, so the 95 modules take 950 pixels after the first
            ' digit.
            Dim CODE_LARGEUR As Single = 10


            'On trace les barres
            For I = 0 To bBare.Length - 1
                'Chiffres
                If I = 2 Then grfx.DrawString(Code.Substring(1, 6), fnt, Brushes.Black, CSng(intOdd), 300)
                ' Digit groups are drawn when the loop reaches module 2 (end of the start guard)
                ' and module 48 (inside the centre guard), at the x reached so far. The second
                ' group ends with the computed check digit.
                If I = 48 Then grfx.DrawString(Code.Substring(7, 5) + bCode(12).ToString, fnt, Brushes.Black, CSng(intOdd), 300)

                ' Modules 0, 2, 46, 48, 92 and 94 are the 1 bits of the start, centre and end
                ' guards. They are drawn 430 pixels tall, reaching past the digits at y 300, while
                ' data bars stop at 300.
                If I = 0 Or I = 2 Or I = 46 Or I = 48 Or I = 92 Or I = 94 Then

                    'On trace les barres de contrôle
                    If bBare(I) = 1 Then
                        ' Each guard index holds a 1 in the getBits pattern, so advancing only
                        ' inside this test still moves x for every guard module.
                        grfx.FillRectangle(Brushes.Black, New Rectangle(intOdd, 0, CInt(CODE_LARGEUR), 430))
                        intOdd += CODE_LARGEUR
                    End If
                Else
                    'On trace les autres barres
                    If bBare(I) = 1 Then
                        grfx.FillRectangle(Brushes.Black, New Rectangle(intOdd, 0, CInt(CODE_LARGEUR), 300))
                        intOdd += CODE_LARGEUR
                    Else
                        ' Spaces still advance x so that later modules stay aligned.
                        intOdd += CODE_LARGEUR
                    End If
                End If
            Next

            'Ecriture du Bitmap
            grfx.Flush()
            grfx.Dispose()
            fnt.Dispose()

            'On retourne l'image finale
            Return bmp
        End Function

        ''' <summary>
        ''' Builds the 95-module pattern as 0/1 bytes: start guard 101, digits 2 to 7 from set 0 or
        ''' 1, centre guard 01010, digits 8 to 13 (including the check digit) from set 2, and end
        ''' guard 101. The first digit gets no bars of its own; it is expressed only through which
        ''' left sets are chosen.
        ''' </summary>
        Private Function getBits(ByVal bCode() As Byte) As Byte()
            Dim strTemp As String = "101"

            Dim strCodeCompletive As String = bitsCode(bCode(0))(3)
            Dim I As Integer

            'Les 6 premiers chiffres (les chiffres pairs seront inversé on 0 => 1 et 1 => 0)
            For I = 1 To 6
                ' Character I-1 of the selector picks the set. For example, first digit 4 has
                ' "010011", so digits 2, 4 and 5 use set 0 and digits 3, 6 and 7 use set 1.
                strTemp &= bitsCode(bCode(I))(CInt(strCodeCompletive.Substring(I - 1, 1)))
            Next

            strTemp += "01010"

            'Les 6 chiffre suivant ( 0 => 1 et 1 => 0)
            For I = 7 To 12
                strTemp &= bitsCode(bCode(I))(2)
            Next

            strTemp += "101"

            'Ecriture des bits sous forme de tableau
            Dim bTemp(strTemp.Length - 1) As Byte
            For I = 0 To strTemp.Length - 1
                ' Subtracting 48, the code of '0', turns each character into the byte 0 or 1 that
                ' Generate tests.
                bTemp(I) = CByte(Asc(strTemp(I)) - 48)
            Next

            Return bTemp
        End Function
    End Class
End Class
