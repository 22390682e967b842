' Builds lookup tables that turn character codes into readable text or HTML image tags, and
' defines in-memory Palette and Image types for indexed bitmaps. BuildCharactersDictionary fills
' two module dictionaries from a tab-separated table plus fixed control codes, then loads a
' 242-entry character array from a second file. It needs strScriptPath set and the dictionaries
' and array already created. A Palette holds RGBA colors and serialises them as blue, green, red
' and alpha characters scaled to 0..255, while an Image stores pixel values row by row in a flat
' array and can copy another Image into itself with optional mirroring. Both types start with all
' sizes zero, and only SetProperties allocates their arrays.
Imports JalveTia.Scripting
Partial Module Module1
    ''' <summary>
    ''' Uses the same keys as objCharactersDictionary, but each file row maps to an HTML img tag
    ''' naming a font bitmap, while the fixed control codes map to the same markup in both
    ''' dictionaries.
    ''' </summary>
    Private objCharactersDictionaryHTML As Scripting.Dictionary
    ''' <summary>
    ''' Maps a character code, taken from column 2 of the font table, to the text in column 3.
    ''' </summary>
    Private objCharactersDictionary As Scripting.Dictionary
    ''' <summary>
    ''' Filled at indices 0 to 241, one file line per slot.
    ''' </summary>
    Private arrFont256S2DUTF8Chars As Object()
    Private strScriptPath As Object
    ''' <summary>
    ''' This sub only adds to the two dictionaries and writes into the array, so all three must
    ''' exist before it runs.
    ''' </summary>
    Public Sub BuildCharactersDictionary()
        Dim objTextStream As Scripting.TextStream
        Dim varLine As Object
        Dim varNextChar As Object

        ' ForReading with True creates an empty file if it is missing, so a missing
        ' table gives an empty dictionary rather than an error.
        objTextStream = objFileSystemObject.OpenTextFile(strScriptPath & "\RLOWFIX.BIN-Fonts-UTF8.txt", Scripting.IOMode.ForReading, True)
        ' The first line is skipped as a header row.
        objTextStream.ReadLine()
        Do While Not objTextStream.AtEndOfStream
            ' Each row needs at least four tab-separated columns, read as font number, glyph
            ' index, code and text.
            varLine = Split(objTextStream.ReadLine, vbTab)
            ' Rows with an empty code column are skipped, so they appear in neither dictionary.
            If varLine(2) <> "" Then
                objCharactersDictionary.Add(varLine(2), varLine(3))
                ' The image name is FONT, then column 0, a dash, column 1 passed through Pad with
                ' width 3 and fill "0", and finally .bmp.
                objCharactersDictionaryHTML.Add(varLine(2), "<img src=""FONT" & varLine(0) & "-" & Pad(varLine(1), 3, "0") & ".bmp"" />")
            End If
        Loop
        objTextStream.Close()
        ' These fixed codes are added after the file rows, so they replace any row of the file
        ' with the same code.
        objCharactersDictionaryHTML.Add("E034", "{Half width alignment}" & vbNewLine)
        objCharactersDictionary.Add("E034", "{Half width alignment}" & vbNewLine)
        objCharactersDictionaryHTML.Add("E0FE", "{Void}" & vbNewLine)
        objCharactersDictionary.Add("E0FE", "{Void}" & vbNewLine)
        objCharactersDictionaryHTML.Add("00", "{End}" & vbNewLine)
        objCharactersDictionary.Add("00", "{End}" & vbNewLine)
        ' The plain dictionary gets the same values as the HTML one here, so plain output also
        ' carries the <br> tag and the braced markers, each followed by a newline.
        objCharactersDictionaryHTML.Add("0303", "<br>" & vbNewLine)
        objCharactersDictionary.Add("0303", "<br>" & vbNewLine)
        objCharactersDictionaryHTML.Add("030000", "{Set color White}" & vbNewLine)
        objCharactersDictionary.Add("030000", "{Set color White}" & vbNewLine)
        objCharactersDictionaryHTML.Add("030001", "{Set color Green}" & vbNewLine)
        objCharactersDictionary.Add("030001", "{Set color Green}" & vbNewLine)
        objCharactersDictionaryHTML.Add("030002", "{Set color Yellow}" & vbNewLine)
        objCharactersDictionary.Add("030002", "{Set color Yellow}" & vbNewLine)
        objCharactersDictionaryHTML.Add("030003", "{Set color Red}" & vbNewLine)
        objCharactersDictionary.Add("030003", "{Set color Red}" & vbNewLine)

        ' The stream variable is reused once the first file has been closed.
        objTextStream = objFileSystemObject.OpenTextFile(strScriptPath & "\FONT256.S2D-Font-UTF8.txt", Scripting.IOMode.ForReading, True)
        ' Reads exactly 242 lines into slots 0 to 241; past the end of a shorter file ReadLine
        ' gives "", and the array needs at least 242 slots.
        For varNextChar = 0 To 241
            ' Each line is stored as read, so slot n holds line n+1 of the file.
            arrFont256S2DUTF8Chars(varNextChar) = objTextStream.ReadLine
        Next
        objTextStream.Close()

    End Sub
    ''' <summary>
    ''' Stores intNumberOfColors RGBA entries whose red, green and blue range from 0 to
    ''' 2^intBitsPerComponent - 1.
    ''' </summary>
    Public Class Palette
        Private intNumberOfColors
        Private intBitsPerComponent
        Private arrData(,) 'Array containing the colors (red, green, blue, alpha)
        Public Sub New()
            intNumberOfColors = 0
            intBitsPerComponent = 0
        End Sub
        Public Sub SetProperties(ByVal pintNumberOfColors, ByVal pintBitsPerComponent)
            Dim varNextColor

            intNumberOfColors = pintNumberOfColors
            intBitsPerComponent = pintBitsPerComponent
            ' Reallocating discards any earlier colors, so every call starts over with newly drawn
            ' components.
            ReDim arrData(pintNumberOfColors - 1, 3)
            ' The generator is seeded with a fixed value just before drawing. Each component is
            ' Int(Rnd * 2^bits), which lies in 0..31 for 5 bits, and alpha starts at 0.
            Randomize(314159265)
            For varNextColor = 0 To pintNumberOfColors - 1
                Int(Rnd() * 2 ^ pintBitsPerComponent)
                arrData(varNextColor, 0) = Int(Rnd() * 2 ^ pintBitsPerComponent)
                arrData(varNextColor, 1) = Int(Rnd() * 2 ^ pintBitsPerComponent)
                arrData(varNextColor, 2) = Int(Rnd() * 2 ^ pintBitsPerComponent)
                arrData(varNextColor, 3) = 0
            Next
        End Sub
        ''' <summary>
        ''' Indices outside 0..NumberOfColors-1 are ignored without error. Component values are
        ''' stored unchecked, so callers should keep them within MaximumComponentValue for
        ''' GetBMPData to stay in byte range.
        ''' </summary>
        Public Sub SetColor(ByVal pintColorIndex, ByVal pintRed, ByVal pintGreen, ByVal pintBlue, ByVal pintAlpha)
            If (pintColorIndex >= 0) And (pintColorIndex < intNumberOfColors) Then
                arrData(pintColorIndex, 0) = pintRed
                arrData(pintColorIndex, 1) = pintGreen
                arrData(pintColorIndex, 2) = pintBlue
                arrData(pintColorIndex, 3) = pintAlpha
            End If
        End Sub
        Public ReadOnly Property NumberOfColors
            Get
                NumberOfColors = intNumberOfColors
            End Get
        End Property
        Public ReadOnly Property MaximumComponentValue
            Get
                ' With 5 bits per component this gives 2^5 - 1 = 31.
                MaximumComponentValue = 2 ^ intBitsPerComponent - 1
            End Get
        End Property
        ''' <summary>
        ''' Produces four characters per color, so the length is 4 × NumberOfColors, and zero colors
        ''' give an empty string.
        ''' </summary>
        Public Function GetBMPData()
            Dim strData
            Dim varNextColor

            strData = ""
            For varNextColor = 0 To intNumberOfColors - 1
                ' Each component is scaled by c * 255 \ max using integer division. With 5 bits,
                ' 31 becomes 255 and 16 becomes 4080 \ 31 = 131. Blue comes first, then green and
                ' red, and alpha is written unscaled.
                strData = strData & ChrW(arrData(varNextColor, 2) * 255 \ (2 ^ intBitsPerComponent - 1)) & _
                    ChrW(arrData(varNextColor, 1) * 255 \ (2 ^ intBitsPerComponent - 1)) & _
                    ChrW(arrData(varNextColor, 0) * 255 \ (2 ^ intBitsPerComponent - 1)) & _
                    ChrW(arrData(varNextColor, 3))
            Next
            GetBMPData = strData
        End Function
    End Class
    Partial Public Class Image
        ''' <summary>
        ''' Width, height and depth stay 0 until SetProperties succeeds.
        ''' </summary>
        Private intWidth
        Private intHeight
        Private intBitDepth
        ''' <summary>
        ''' Holds Width × Height values, with pixel (x, y) at index y * Width + x.
        ''' </summary>
        Private arrData() 'Array containing the pixels data
        Public Sub New()
            intWidth = 0
            intHeight = 0
            intBitDepth = 0
        End Sub
        ''' <summary>
        ''' Returns False and keeps the previous size, depth and pixels when the width or height is
        ''' not positive or the depth is not 4, 8 or 24.
        ''' </summary>
        Public Function SetProperties(ByVal pintWidth, ByVal pintHeight, ByVal pintBitDepth)
            '   Define the image size. Initialize An array containing the pixels.
            Dim varNextPixel
            Dim blnOK

            blnOK = False
            'Check if the pixel size is 4 bits, 8 bits or 24 bits, and that width and height >0
            If (pintWidth > 0) And (pintHeight > 0) And _
            ((pintBitDepth = 4) Or (pintBitDepth = 8) Or (pintBitDepth = 24)) Then
                intWidth = pintWidth
                intHeight = pintHeight
                intBitDepth = pintBitDepth
                ' A 4 by 3 image gets indices 0..11, all cleared to 0 by the loop below.
                ReDim arrData(pintWidth * pintHeight - 1)
                For varNextPixel = 0 To UBound(arrData)
                    arrData(varNextPixel) = 0
                Next
                blnOK = True
            End If

            SetProperties = blnOK

        End Function
        Public ReadOnly Property Width
            Get
                Width = intWidth
            End Get
        End Property
        Public ReadOnly Property Height
            Get
                Height = intHeight
            End Get
        End Property
        Public ReadOnly Property BitDepth
            Get
                BitDepth = intBitDepth
            End Get
        End Property
        Public Function SetPixel(ByVal pintX, ByVal pintY, ByVal pintValue)
            Dim blnOK

            blnOK = False

            'Check if the pixel is within the image and has a compatible bit depth
            If (pintX >= 0) And (pintX <= intWidth - 1) And _
            (pintY >= 0) And (pintY <= intHeight - 1) And _
            (pintValue <= 2 ^ intBitDepth - 1) Then
                ' Pixel (1, 2) in an image 4 wide lands at index 2 * 4 + 1 = 9. The value check
                ' above caps values at 15 for depth 4, 255 for depth 8 and 16777215 for depth 24.
                arrData(pintY * intWidth + pintX) = pintValue
                blnOK = True
            End If
            SetPixel = blnOK
        End Function
        ''' <summary>
        ''' Coordinates outside the image read as 0 instead of raising, which also holds for an
        ''' image whose SetProperties never succeeded.
        ''' </summary>
        Public Function GetPixel(ByVal pintX, ByVal pintY)
            If (pintX >= 0) And (pintX <= intWidth - 1) And _
            (pintY >= 0) And (pintY <= intHeight - 1) Then
                GetPixel = arrData(pintY * intWidth + pintX)
            Else
                GetPixel = 0
            End If
        End Function
        ''' <summary>
        ''' Places pImage with its top-left corner at (pintX, pintY). If any part would fall
        ''' outside, nothing is drawn and False is returned, so there is no clipping. Source values
        ''' are copied without checking them against this image's bit depth.
        ''' </summary>
        Public Function PutImage(ByVal pintX, ByVal pintY, ByVal pImage, ByVal pblnHorizontalFlip, ByVal pblnVerticalFlip)
            Dim varWhereToPutIt
            Dim varNextPixelX, varNextPixelY
            Dim blnOK

            blnOK = False

            'Check if there is enough room to draw the image
            If (pintX >= 0) And (pintX + pImage.Width <= intWidth) And _
            (pintY >= 0) And (pintY + pImage.Height <= intHeight) Then
                For varNextPixelY = 0 To pImage.Height - 1
                    ' Start index of this destination row; adding the column gives each target
                    ' pixel.
                    varWhereToPutIt = (pintY + varNextPixelY) * intWidth + pintX
                    For varNextPixelX = 0 To pImage.Width - 1
                        ' Flips read mirrored source coordinates. With a source 8 wide and a
                        ' horizontal flip, destination column 0 takes source column 7, and both
                        ' flips together turn the source by 180 degrees.
                        If pblnHorizontalFlip Then
                            If pblnVerticalFlip Then
                                arrData(varWhereToPutIt + varNextPixelX) = pImage.GetPixel(pImage.Width - 1 - varNextPixelX, pImage.Height - 1 - varNextPixelY)
                            Else
                                arrData(varWhereToPutIt + varNextPixelX) = pImage.GetPixel(pImage.Width - 1 - varNextPixelX, varNextPixelY)
                            End If
                        Else
                            If pblnVerticalFlip Then
                                arrData(varWhereToPutIt + varNextPixelX) = pImage.GetPixel(varNextPixelX, pImage.Height - 1 - varNextPixelY)
                            Else
                                arrData(varWhereToPutIt + varNextPixelX) = pImage.GetPixel(varNextPixelX, varNextPixelY)
                            End If
                        End If
                    Next
                Next
                blnOK = True
            End If

            PutImage = blnOK
        End Function
    End Class
End Module
