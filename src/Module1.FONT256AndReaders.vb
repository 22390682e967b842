' Decodes a FONT256.S2D font file into one BMP per glyph, a single vertical strip of all glyphs,
' and a text dump of the header fields and tilemap. Reading is strictly sequential through the
' module-level objDataFile, so every helper call advances the same file position and the decoder's
' fixed sequence of reads and skips defines the layout. ReadByteOfData, ReadWordOfData and
' ReadDWordOfData turn characters read into numbers, with word order chosen by the Endian field.
' LoadSaturnPalette reads colors at the current position with an explicit byte order. Pad,
' IntToString and IntToBin are formatting helpers.
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices
Partial Module Module1

    ''' <summary>
    ''' Shared by ReadWordOfData and ReadDWordOfData: a value equal to 1 reads big-endian (first
    ''' byte most significant), and any other value reads little-endian.
    ''' </summary>
    Private Endian As Object
    '   ///////////////////////////////////////
    '   //        'FONT256.S2D' decoder      ///
    '   ///////////////////////////////////////
    Public Sub DecodeFONT256S2D(ByVal pstrFolder As Object, ByVal pstrFileName As Object, ByVal pstrOutputFolder As Object)

        Dim i As Object
        Dim j As Object
        Dim k As Object
        Dim objImage() As Object
        Dim objTilesetImage As Object
        Dim objImageClone As Object
        Dim intPalette As Object
        Dim intLoopX As Object
        Dim intLoopY As Object

        Dim intMapDataFileOffset As Object
        Dim intMapDataSize As Object
        Dim intPageDataFileOffset As Object
        Dim intPageDataSize As Object
        Dim intCharacterGeneratorDataFileOffset As Object
        Dim intCharacterGeneratorDataSize As Object
        Dim intPaletteDataFileOffset As Object
        Dim intPaletteDataSize As Object
        Dim intAttributeDataFileOffset As Object
        Dim intAttributeDataSize As Object
        Dim intPageNumber As Object
        Dim intCharacterControlData As Object
        Dim intPatternNameAuxiliaryData As Object
        Dim intPatternNumber As Object
        Dim objSaturnPalette As Object
        Dim objTileImage As Object
        Dim intHorizontalPageNumber As Object
        Dim intVerticalPageNumber As Object
        Dim intPaletteNumber As Object
        Dim intNumberOfColors As Object

        Console.WriteLine(pstrFileName)

        ' pstrFolder gets a backslash added, but pstrOutputFolder is concatenated directly, so it
        ' must already end with a separator for the output folder to land inside it.
        objDataFile = objFileSystemObject.OpenTextFile(pstrFolder & "\" & pstrFileName, Scripting.IOMode.ForReading, False)

        If Not objFileSystemObject.FolderExists(pstrOutputFolder & pstrFileName & " - Decoded") Then

            objFileSystemObject.CreateFolder(pstrOutputFolder & pstrFileName & " - Decoded")

        End If

        ' Opened for writing with create enabled, so an existing dump from an earlier run is
        ' replaced.
        objDumpFile = objFileSystemObject.OpenTextFile(pstrOutputFolder & pstrFileName & " - Decoded\zzzz Dump.txt", Scripting.IOMode.ForWriting, True)

        objDumpFile.WriteLine("File Signature: " & objDataFile.Read(16))
        ' After the 16-character signature, 60 dwords (240 bytes) bring the header to byte 256.
        ' Entries come in groups of four, and only the first two of each group (offset and size)
        ' are logged. The offsets are never used to seek; decoding relies on the fixed layout
        ' instead.
        Dim intMapAndPageOffsets(59) As Object

        For i = 0 To 59

            intMapAndPageOffsets(i) = ReadDWordOfData()

        Next

        objDumpFile.WriteLine("Map data offset: " & intMapAndPageOffsets(0))

        objDumpFile.WriteLine("Map data size: " & intMapAndPageOffsets(1))

        objDumpFile.WriteLine("Page data (tilemap) offset: " & intMapAndPageOffsets(4))

        objDumpFile.WriteLine("Page data (tilemap) size: " & intMapAndPageOffsets(5))

        objDumpFile.WriteLine("Character Generator data (tileset) offset: " & intMapAndPageOffsets(8))

        objDumpFile.WriteLine("Character Generator data (tileset) size: " & intMapAndPageOffsets(9))

        objDumpFile.WriteLine("Palette data offset: " & intMapAndPageOffsets(12))

        objDumpFile.WriteLine("Palette data size: " & intMapAndPageOffsets(13))

        objDumpFile.WriteLine("Attribute data offset: " & intMapAndPageOffsets(16))

        objDumpFile.WriteLine("Attribute data size: " & intMapAndPageOffsets(17))

        objDumpFile.WriteLine("Map data: ")

        ' The map block is 2 + 2 + 12 + 2 + 14 = 32 bytes; the skips discard fields that are not
        ' reported.
        objDumpFile.WriteLine(vbTab & "Horizontal page number (page size): " & ReadWordOfData())

        objDumpFile.WriteLine(vbTab & "Vertical page number (page size): " & ReadWordOfData())

        objDataFile.Read(12)

        objDumpFile.WriteLine(vbTab & "Page number: " & ReadWordOfData())

        objDataFile.Read(14)

        objDumpFile.WriteLine("Page data: ")

        intCharacterControlData = ReadDWordOfData()

        objDumpFile.WriteLine(vbTab & "Character control data: " & intCharacterControlData)

        ' Mask 65536 tests bit 16 of the control dword.
        If (intCharacterControlData And 65536) = 0 Then

            objDumpFile.WriteLine(vbTab & vbTab & "Character size: 1x1 cell")

        Else

            objDumpFile.WriteLine(vbTab & vbTab & "Character size: 2x2 cell")

        End If

        ' Mask 7340032 (0x700000) isolates bits 20 to 22. A field of 0 means 16 colors and
        ' 0x100000 means 256; any other value writes no color line.
        If (intCharacterControlData And 7340032) = 0 Then

            objDumpFile.WriteLine(vbTab & vbTab & "Number of character colors: 16 colors")

        End If

        If (intCharacterControlData And 7340032) = 1048576 Then

            objDumpFile.WriteLine(vbTab & vbTab & "Number of character colors: 256 colors")

        End If

        intPatternNameAuxiliaryData = ReadWordOfData()

        objDumpFile.WriteLine(vbTab & "Pattern name auxiliary data: " & intPatternNameAuxiliaryData)

        ' Mask 32768 tests bit 15 of the auxiliary word, and 16384 below tests bit 14.
        If (intPatternNameAuxiliaryData And 32768) = 0 Then

            objDumpFile.WriteLine(vbTab & vbTab & "Pattern name data size: 1 word")

        Else

            objDumpFile.WriteLine(vbTab & vbTab & "Pattern name data size: 2 word")

        End If

        If (intPatternNameAuxiliaryData And 16384) = 0 Then

            objDumpFile.WriteLine(vbTab & vbTab & "Character No. auxiliary mode: 10 bits")

        Else

            objDumpFile.WriteLine(vbTab & vbTab & "Character No. auxiliary mode: 12 bits")

        End If

        ' Completes the 16-byte page block: 4 (control) + 2 (auxiliary) + 10 skipped.
        objDataFile.Read(10)

        objDumpFile.WriteLine("Tilemap")

        ' 4096 words (8192 bytes) are logged one per line but are not used to build the images.
        Dim intTilemap(4095) As Object
        For i = 0 To 4095
            intTilemap(i) = ReadWordOfData()

            objDumpFile.WriteLine(intTilemap(i))

        Next

        objDataFile.Read(16)

        ' 242 tiles (indices 0 to 241), each 64 bytes with one byte per pixel in row order (k is
        ' x, j is y), consume 15488 bytes in total.
        ReDim objImage(241)

        For i = 0 To UBound(objImage)

            objImage(i) = New Image
            objImage(i).SetProperties(8, 8, 8)

            For j = 0 To 7

                For k = 0 To 7

                    objImage(i).SetPixel(k, j, ReadByteOfData())

                Next

            Next

        Next

        objTilesetImage = New Image
        ' The strip is 8 pixels wide and 1936 = 242 × 8 pixels tall, so the tiles stack
        ' vertically.
        objTilesetImage.SetProperties(8, 1936, 8)

        ' The palette header is 2 + 2 + 12 skipped = 16 bytes before the color entries.
        objDumpFile.WriteLine("Palette Number: " & ReadWordOfData())

        objDumpFile.WriteLine("Palette size? (number of colors): " & ReadWordOfData())

        objDataFile.Read(12)

        ' 256 entries × 2 bytes = 512 bytes, always read big-endian here regardless of the Endian
        ' field.
        objSaturnPalette = LoadSaturnPalette(objDataFile, 256, 1)

        objDataFile.Read(484)

        For i = 0 To 241

            objTileImage = objImage(i)
            ' Tile i is placed at y = i × 8; for example, tile 3 fills rows 24 to 31. The
            ' individual file name is zero-padded by Pad, so tile 7 becomes FONT256S2D-007.bmp.
            objTilesetImage.PutImage(0, i * 8, objTileImage, False, False)
            objTileImage.ExportToBMP(pstrOutputFolder & pstrFileName & " - Decoded\FONT256S2D-" & Pad(i, 3, "0") & ".bmp", objSaturnPalette)

        Next 'i

        objTilesetImage.ExportToBMP(pstrOutputFolder & pstrFileName & " - Decoded\FONT256.S2D.bmp", objSaturnPalette)

        ' Both files are module-level, so they are closed here before another decode reuses the
        ' fields.
        objDataFile.Close()
        objDumpFile.Close()

    End Sub

    Public Function Pad(ByVal pstrString As Object, ByVal pintDesiredLength As Object, _
 ByVal pstrPaddingCharacter As Object) As Object
        'This function adds a specified number of a specified character
        'to the beginning of a string until that string reaches the specified
        'length.
        'For example, Pad("Hello", 8, "#") will return "###Hello".
        '
        'INPUT:     pstrString              The string to pad
        '           pintDesiredLength       The total desired length of
        '                                   the padded string
        '           pstrPaddingCharacter    The character to use to pad with
        '
        'OUTPUT:    A padded string

        pstrString = CStr(pstrString)

        ' A string already at or above the desired length is returned unchanged, not truncated.
        ' CChar takes only the first character of the padding argument. Numbers work too, because
        ' CStr converts them first.
        If Len(pstrString) < pintDesiredLength Then

            Pad = New String(CChar(pstrPaddingCharacter), pintDesiredLength - Len(pstrString)) & pstrString

        Else

            Pad = pstrString

        End If

    End Function

    Public Function ReadByteOfData() As Object

        ' The character code of each character read is taken as the byte value, so one character
        ' corresponds to one byte of the file.
        ReadByteOfData = AscW(objDataFile.Read(1))

    End Function

    Public Function ReadWordOfData() As Object

        'Read a word (16-bit value) from the data file, taking into
        'account the endian setting (big endian or little endian)

        If Endian = 1 Then  'big endian

            ' Operands are evaluated left to right, so the first Read is the first byte. Bytes
            ' 0x12, 0x34 give 0x1234 (4660) big-endian and 0x3412 (13330) little-endian.
            ReadWordOfData = AscW(objDataFile.Read(1)) * &H100 + AscW(objDataFile.Read(1))

        Else

            ReadWordOfData = AscW(objDataFile.Read(1)) + &H100 * AscW(objDataFile.Read(1))

        End If

    End Function

    Public Function ReadDWordOfData() As Object

        'Read a double word (32-bit value) from the data file,
        'taking into account the endian setting (big endian or little endian)

        If Endian = 1 Then  'big endian

            ' The L suffix makes the high-word product a Long. A high word of 0xFFFF times 0x10000
            ' is 4294901760, which exceeds the 32-bit Integer range.
            ReadDWordOfData = (AscW(objDataFile.Read(1)) * &H100 + AscW(objDataFile.Read(1))) * &H10000L + _
             AscW(objDataFile.Read(1)) * &H100 + AscW(objDataFile.Read(1))

        Else

            ReadDWordOfData = AscW(objDataFile.Read(1)) + &H100 * AscW(objDataFile.Read(1)) + &H10000L * (AscW(objDataFile.Read(1)) + &H100 * AscW(objDataFile.Read(1)))

        End If

    End Function

    Public Function IntToString(ByVal Value As Object) As Object

        Dim intFirst As Object
        Dim intSecond As Object
        Dim intThird As Object
        Dim intFourth As Object

        ' Splits the value into four bytes, least significant first, which reverses a
        ' little-endian dword read. For example, 0x41424344 yields character codes 0x44, 0x43,
        ' 0x42, 0x41, giving "DCBA".
        intFirst = (Value And &HFF) Mod &H100
        intSecond = ((Value And &HFF00) \ &H100) Mod &H100
        intThird = ((Value And &HFF0000) \ &H10000) Mod &H100
        intFourth = ((Value And &HFF000000) \ &H1000000) Mod &H100

        IntToString = ChrW(intFirst) & ChrW(intSecond) & ChrW(intThird) & ChrW(intFourth)

    End Function

    Public Function IntToBin(ByVal pintInteger As Object, ByVal pintNumberofBits As Object) As Object

        '///////////////////////////////////////////////////////////////////////////////////////////////////////////'
        '//    'IntToBin' function                                                                                 //'
        '//                                                                                                       //'
        '//    PURPOSE: To convert a non-negative integer into a binary string.                                   //'
        '//                                                                                                       //'
        '//    INPUTS:  pintInteger -    The non-negative integer to convert.                                     //'
        '//                                                                                                       //'
        '//             pintNumberOfBits -The desired number of binary bits in the result.                       //'
        '//                                                                                                       //'
        '//    OUTPUTS: None.                                                                                     //'
        '//                                                                                                       //'
        '//    RETURNS: The value of pintInteger represented as a binary string.                                  //'
        '//                                                                                                       //'
        '//    MODIFICATION HISTORY:                                                                              //'
        '//                                                                                                       //'
        '//    May 19th, 2010:    Added the ability to specify the number of binary bits included in the result. ///'
        '///////////////////////////////////////////////////////////////////////////////////////////////////////////'

        Dim intCounter As Object
        Dim intTemp As Object
        Dim intBit As Object

        Dim strReturnValue As Object = ""

        intTemp = pintInteger

        ' Bits are prepended from least significant upward, so the result has exactly
        ' pintNumberofBits characters. Higher bits are dropped and zero bits gives "". For
        ' example, IntToBin(5, 4) is "0101", and IntToBin(18, 4) is "0010".
        For intCounter = 0 To pintNumberofBits - 1

            intBit = intTemp Mod 2
            strReturnValue = CStr(intBit) + strReturnValue
            intTemp = intTemp \ 2

        Next

        IntToBin = strReturnValue

    End Function

    Public Function LoadSaturnPalette(ByVal pobjFile As Object, ByVal pintNumberOfColors As Object, ByVal pintEndian As Object) As Object

        ' Loads palette data for Saturn games.
        ' INPUTS:  pobjFile     - File to load from.
        '          pintNumberOfColors - Number of colors to load (at current file pointer).
        '          pintEndian   - Endian of data. 1 = big endian, 0 = little endian.
        ' RETURNS: Palette object with dimensions RGB, pintNumberOfColors.

        Dim intLoopX As Object
        Dim intLoopY As Object
        Dim intData As Object
        Dim objPalette As Object = New Palette

        ' Each entry is one 16-bit word, so the call consumes pintNumberOfColors × 2 bytes from
        ' pobjFile. It uses the pintEndian argument, not the Endian field.
        objPalette.SetProperties(pintNumberOfColors, 5)

        For intLoopY = 0 To pintNumberOfColors - 1

            If pintEndian = 1 Then 'big endian

                intData = AscW(pobjFile.Read(1)) * &H100 + AscW(pobjFile.Read(1))

            Else 'little endian

                intData = AscW(pobjFile.Read(1)) + AscW(pobjFile.Read(1)) * &H100

            End If 'big endian

            ' The channels are bits 0 to 4, 5 to 9 and 10 to 14, passed in that order; bit 15 is
            ' ignored. For example, 0x7C1F (31775) gives 31, 31775 \ 32 = 992 And 31 = 0, and
            ' 31775 \ 1024 = 31, so the color is (31, 0, 31).
            objPalette.SetColor(intLoopY, intData And &H1F, (intData \ 32) And &H1F, (intData \ 1024) And &H1F, 0)

        Next 'y

        Return objPalette

    End Function

End Module
