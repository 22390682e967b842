' Converts a folder of game data files into readable dumps, bitmaps and 3D model files. Main
' checks the two folder arguments, sets up the shared file-system object and character
' dictionaries, then walks the sorted file list and hands each file to one decoder chosen by its
' upper-cased name. A file matching no name is sent to the raw-image decoder only when its first
' two characters are PP or pp. DecodeDGN reads its file front to back, so the order of its reads
' follows the file layout: header, Structure1, Structure2 textures, then Structure3 models. The
' tab-separated rows it builds go into module-level builders that collect every DGN file of the
' run, and Main writes them out once after the loop.
Partial Module Module1

    ''' <summary>
    ''' Shared writer handle, reused for Structure1.bin, Structure3.bin and the merged tables; each
    ''' use opens it and closes it again before the next.
    ''' </summary>
    Private fItem As Scripting.TextStream
    ''' <summary>
    ''' Set by Main to the bare name of the file being decoded, before each decoder is called.
    ''' </summary>
    Private strFileName
    ' The DGN tables gather the rows of every DGN file of a run.
    Private strCommonReport As String
    ''' <summary>
    ''' In a multi-variable Dim with As New, each variable gets its own builder. Each row starts
    ''' with the file name and an entry index, has tab-separated cells and ends in CRLF.
    ''' </summary>
    Private objStructure1A, objStructure1B, objStructure1C, objStructure1E As New StringBuilder
    Private objStructure1Fa, objStructure1Fb, objStructure1Fc, objStructure1Fd, objStructure1Fe, objStructure1Ff As New StringBuilder
    Private objStructure1G1, objStructure1G2, objStructure2, objStructure3a, objStructure3b, objStructure3c As New StringBuilder
    Private arrSPLLSpellDescriptors(24, 27)
    Private arrPLRDChampionDescriptors(19, 40)
    Private arrTABLData(215)
    ' One string array for each TEXT block position, 3 to 7.
    Private arrStrings(4)
    Private arrCurrentStringArray

    ''' <summary>
    ''' Processes files one at a time: each decoder opens, reads and closes its own input and output
    ''' files. The DGN tables are the only output that spans files, so they are written after the
    ''' loop.
    ''' </summary>
    Sub Main()
        Dim i, varFile, strName, strSourceFolder, strOutputFolder
        Dim arrFiles(), arrTables(), arrNames

        ' With fewer than two arguments, only the usage line is printed, and no folder or
        ' dictionary is touched.
        If WScript.Arguments.Count < 2 Then
            Console.WriteLine("Usage: " & WScript.ScriptName & " <source folder> <output folder>")
            Exit Sub
        End If
        ' Mono maps no "\" in a relative folder, so both are made absolute. The decoders join
        ' names to the output folder with no separator.
        strSourceFolder = System.IO.Path.GetFullPath(WScript.Arguments(0))
        ' Only the output folder gets a trailing backslash. The source folder stays bare because
        ' the decoders put "\" between it and the file name themselves.
        strOutputFolder = System.IO.Path.GetFullPath(WScript.Arguments(1)) & "\"

        objFileSystemObject = New Scripting.FileSystemObject
        Endian = 1
        strScriptPath = System.IO.Path.GetDirectoryName(WScript.ScriptFullName)
        objCharactersDictionaryHTML = New Scripting.Dictionary
        objCharactersDictionary = New Scripting.Dictionary
        objCharactersFoundInTexts = New Scripting.Dictionary
        ReDim arrFont256S2DUTF8Chars(241)
        ' A TEXT block counts its strings in a word.
        For i = 0 To 4
            ' New String(65535) {} gives indices 0 to 65535, which is 65536 slots, the largest
            ' count a 16-bit word can hold.
            arrStrings(i) = New String(65535) {}
        Next
        ' Called once before the loop, so every decoder sees the dictionaries already filled.
        BuildCharactersDictionary()

        arrFiles = System.IO.Directory.GetFiles(strSourceFolder)
        ' Sorting fixes the decoding order, so the rows from several DGN files land in the merged
        ' tables in the same order on every run.
        Array.Sort(arrFiles)
        For Each varFile In arrFiles
            strFileName = System.IO.Path.GetFileName(varFile)
            ' Upper-casing makes every match below case-blind. In Like, "?" stands for exactly one
            ' character, so SMAP01.BIN matches SMAP??.BIN and SMAP1.BIN does not.
            strName = UCase(strFileName)
            ' The first test that matches wins, and each file goes to at most one decoder.
            If strName Like "*.DGN" Then
                DecodeDGN(strSourceFolder, strFileName, strOutputFolder)
            ElseIf strName Like "*.MNS" Then
                DecodeMNS(strSourceFolder, strFileName, strOutputFolder)
            ElseIf strName Like "SMAP??.BIN" Then
                DecodeSMAPxxBIN(strSourceFolder, strFileName, strOutputFolder)
            ElseIf strName Like "SNDLEV??.MAP" Then
                DecodeSNDLEVxxMAP(strSourceFolder, strFileName, strOutputFolder)
            ElseIf strName = "RLOWFIX.BIN" Then
                DecodeRES(strSourceFolder, strFileName, strOutputFolder)
            ElseIf strName = "FACE.BIN" Then
                DecodeFACEBIN(strSourceFolder, strFileName, strOutputFolder)
            ElseIf strName = "DM.BIN" Then
                DecodeDMBIN(strSourceFolder, strFileName, strOutputFolder)
            ElseIf strName = "MENU.BPK" Then
                DecodeMENUBPK(strSourceFolder, strFileName, strOutputFolder)
            ElseIf strName = "STABG.BIN" Then
                DecodeSTABGBIN(strSourceFolder, strFileName, strOutputFolder)
            ElseIf strName = "NBG3.BIN" Then
                DecodeNBG3BIN(strSourceFolder, strFileName, strOutputFolder)
            ElseIf strName = "ITEM.IBS" Then
                DecodeITEMIBS(strSourceFolder, strFileName, strOutputFolder)
            ElseIf strName = "FONT256.S2D" Then
                DecodeFONT256S2D(strSourceFolder, strFileName, strOutputFolder)
            ElseIf FileLen(varFile) >= 2 Then
                ' Any other file is decoded as raw images when it starts with PP or pp.
                objDataFile = objFileSystemObject.OpenTextFile(varFile, Scripting.IOMode.ForReading)
                strName = objDataFile.Read(2)
                objDataFile.Close()
                ' The test matches case exactly: "PP" and "pp" pass, while "Pp" or "pP" do not.
                If strName = "PP" Or strName = "pp" Then DecodeRawPPpp(strSourceFolder, strFileName, strOutputFolder)
            End If
        Next

        ' The merged DGN tables, written once every DGN file of the run is decoded.
        If strCommonReport <> "" Then
            ' Both lists hold 17 entries, and position i of each belongs to the same table, so a
            ' table added to one must be added to the other at the same place. ToString works for
            ' the builders and for the plain report string.
            arrTables = New Object() {objStructure1A, objStructure1B, objStructure1C, objStructure1E, objStructure1Fa, objStructure1Fb, objStructure1Fc, objStructure1Fd, objStructure1Fe, objStructure1Ff, objStructure1G1, objStructure1G2, objStructure2, objStructure3a, objStructure3b, objStructure3c, strCommonReport}
            arrNames = Split("Structure1A Structure1B Structure1C Structure1E Structure1Fa Structure1Fb Structure1Fc Structure1Fd Structure1Fe Structure1Ff Structure1G1 Structure1G2 Structure2 Structure3a Structure3b Structure3c CommonReport")
            For i = 0 To UBound(arrTables)
                ' ForWriting with True creates each table file or overwrites it, so only the
                ' current run's DGN files appear.
                fItem = objFileSystemObject.OpenTextFile(strOutputFolder & arrNames(i) & ".txt", Scripting.IOMode.ForWriting, True)
                fItem.Write(arrTables(i).ToString)
                fItem.Close()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reads the DGN file strictly in sequence. The 12 single bytes plus six words and three dwords
    ''' of the header come to 36 bytes, and the skip of 2012 brings the stream to byte 2048. Then
    ''' come intOffsetStructure1B bytes of Structure1, intOffsetStructure1F bytes of Structure2
    ''' (descriptors plus texture data), and intOffsetTextureRawData bytes of Structure3. Every read
    ''' moves the stream forward, so reordering, adding or dropping any read shifts all the blocks
    ''' after it.
    ''' </summary>
    Sub DecodeDGN(pstrFolder, pstrFileName, pstrOutputFolder)
        Dim i, j, intRow, intColumn, intCoordinate, intBytePosition
        Dim blnPixelNotTransparent, blnFinished
        Dim Structure1Array1(), Structure3Array1(), StructureOffsets(), Structure2Line0()
        Dim Structure2Array(,)
        Dim TextureRawDataArray, Structure3aArray1, Structureb1, Structurec1
        Dim intOffsetStructure1A, intOffsetStructure1B, intOffsetStructure2, intOffsetStructure1E, intOffsetStructure1F, intOffsetStructure3
        Dim intOffsetStructure1G, intOffsetTextureRawData, intOffsetTextureRawData2, intTextureRawDataSize
        Dim intOffsetBMPImage, fImage, fPalette
        Dim intS1FUnknown1, intS1FUnknown2
        Dim intNumberOfEntriesStructure1Fa, intNumberOfEntriesStructure1Fb, intNumberOfEntriesStructure1Fc
        Dim intNumberOfEntriesStructure1Fd, intNumberOfEntriesStructure1Fe, intNumberOfEntriesStructure1Ff
        Dim intOffsetStructure1Fa, intOffsetStructure1Fb, intOffsetStructure1Fc
        Dim intOffsetStructure1Fd, intOffsetStructure1Fe, intOffsetStructure1Ff
        Dim intNumberOfEntriesStructure1G, intOffsetStructure1GPart2
        Dim intNumberOfTotalStructure2Entries, intPositionOfStartOfPaletteTable
        Dim intStructure3NumberOfOffsets, intUnknownFlags, intNumberOfEntriesStructure3a, intNumberOfEntriesStructure3bc
        Dim intOffsetStructure3a, intOffsetStructure3b, intOffsetStructure3c
        Dim intStructure3HeaderValue1, intStructure3HeaderValue2, intStructure3HeaderValue3, intStructure3HeaderValue4, intStructure3HeaderValue5
        Dim strTemp1, strTemp2, lngTemp2
        Dim objTexturePalettes As New Scripting.Dictionary
        Dim strOutput, strVertexData, objX3DFile
        Dim bytR, bytG, bytB
        Dim dblX1, dblY1, dblZ1, dblX2, dblY2, dblZ2, dblX3, dblY3, dblZ3
        Dim dblLength, dblNormalX, dblNormalY, dblNormalZ
        Dim dblFaceNormalX, dblFaceNormalY, dblFaceNormalZ

        Console.WriteLine(pstrFileName)

        ' ForReading with False stops a missing file from being created.
        objDataFile = objFileSystemObject.OpenTextFile(pstrFolder & "\" & pstrFileName, Scripting.IOMode.ForReading, False)

        ' The folder is created only when it is missing, because CreateFolder fails on a folder
        ' that already exists.
        If objFileSystemObject.FolderExists(pstrOutputFolder & pstrFileName & " - Decoded") = False Then
            objFileSystemObject.CreateFolder(pstrOutputFolder & pstrFileName & " - Decoded")
        End If

        ' ForWriting with True creates the dump or overwrites it on each run.
        objDumpFile = objFileSystemObject.OpenTextFile(pstrOutputFolder & pstrFileName & " - Decoded" & "\zzzz Dump.txt", Scripting.IOMode.ForWriting, True)



        'Read in the header - not all of it is known...

        objDumpFile.WriteLine("**** Block: Header")
        objDumpFile.WriteLine("Byte 0: " & Pad(Hex(ReadByteOfData), 2, "0"))
        objDumpFile.WriteLine("Dungeon level number: " & Pad(Hex(ReadByteOfData), 2, "0"))

        objDumpFile.Write("Bytes 2-10:")
        For i = 0 To 9
            objDumpFile.Write(" " & Pad(Hex(ReadByteOfData), 2, "0"))
        Next
        objDumpFile.WriteLine("")


        ' Word-sized fields are counted in 2048-byte units, so a word of 3 becomes 6144 bytes.
        ' Dword fields are kept as they stand.
        intOffsetStructure1A = ReadWordOfData * 2048
        intOffsetStructure1B = ReadWordOfData * 2048
        intOffsetStructure2 = ReadDWordOfData
        intOffsetStructure1E = ReadWordOfData * 2048
        intOffsetStructure1F = ReadWordOfData * 2048
        intOffsetStructure3 = ReadDWordOfData
        intOffsetStructure1G = ReadWordOfData * 2048
        intOffsetTextureRawData = ReadWordOfData * 2048
        intOffsetTextureRawData2 = ReadDWordOfData


        ' The upper bound is size minus one, so the array holds exactly intOffsetStructure1B
        ' bytes. For example, a word of 5 gives 10240 bytes with indices 0 to 10239.
        ReDim Structure1Array1(intOffsetStructure1B - 1)
        ' The Structure3 buffer is sized by the texture word times 2048, and the whole Structure3
        ' block is later read into it in one pass.
        ReDim Structure3Array1(intOffsetTextureRawData - 1)


        ' Skips the rest of the header so that Structure1 starts at file byte 2048.
        objDataFile.Read(2012)


        'Read in Structure1

        fItem = objFileSystemObject.OpenTextFile(pstrOutputFolder & pstrFileName & " - Decoded" & "\Structure1.bin", Scripting.IOMode.ForWriting, True)

        For i = 0 To UBound(Structure1Array1)
            Structure1Array1(i) = ReadByteOfData
            ' ChrW of a 0-255 value gives the character with that code, so the .bin file is a
            ' byte-for-byte copy of the block.
            fItem.Write(ChrW(Structure1Array1(i)))
        Next

        fItem.Close()


        Dim Structure1Header(11)

        objDumpFile.WriteLine(vbCrLf & "**** Block: Structure1")
        objDumpFile.Write("Bytes 0-7:")
        For i = 0 To 7
            objDumpFile.Write(" " & Pad(Hex(Structure1Array1(i)), 2, "0"))
        Next
        intBytePosition = 8
        objDumpFile.WriteLine("")


        'Work out the headers

        strCommonReport = strCommonReport & vbCrLf
        For i = 0 To 11
            ' Builds a big-endian dword from 4 bytes at 8 + 4i, so header i = 11 takes bytes 52 to
            ' 55. The twelve values fill bytes 8 to 55 and are used below as byte positions inside
            ' Structure1Array1.
            Structure1Header(i) = Structure1Array1(4 * i + 8) * 2 ^ 24 + Structure1Array1(4 * i + 9) * 2 ^ 16 + Structure1Array1(4 * i + 10) * 2 ^ 8 + Structure1Array1(4 * i + 11)
            objDumpFile.WriteLine(" " & Pad(Hex(Structure1Header(i)), 8, "0"))

            strCommonReport = strCommonReport & vbTab & Pad(Hex(Structure1Header(i)), 8, "0")

        Next

        objDumpFile.WriteLine("Structure1A: 24 bytes entries. Number of entries from header: " & Structure1Header(1))
        ' Structure1A starts right after the header dwords, at byte 56, in 24-byte entries, so
        ' entry 2 begins at 56 + 48 = 104. A count of 0 gives no rows.
        For i = 0 To Structure1Header(1) - 1
            objStructure1A.Append(pstrFileName & vbTab & i)
            For j = 0 To 23
                objDumpFile.Write(Pad(Hex(Structure1Array1(24 * i + j + 56)), 2, "0") & " ")
                objStructure1A.Append(vbTab & Pad(Hex(Structure1Array1(24 * i + j + 56)), 2, "0"))
            Next
            objStructure1A.Append(vbCrLf)
            objDumpFile.WriteLine("")
        Next


        objDumpFile.WriteLine("Structure1B: 64x64 grid of 8 bytes entries")
        ' Reads bytes 20 to 23, which are header dword 3, as a big-endian value: (256*b20 +
        ' b21)*65536 + 256*b22 + b23.
        intOffsetBMPImage = (256 * Structure1Array1(20) + Structure1Array1(21)) * 65536 + (256 * Structure1Array1(22) + Structure1Array1(23))

        fPalette = New Palette
        fPalette.SetProperties(256, 8)

        fImage = New Image
        fImage.SetProperties(64, 64, 8)


        ' Each cell is 8 bytes and each row is 64 cells, or 512 bytes, so the grid spans 32768
        ' bytes. Row 1, column 2 starts at base + 512 + 16 = base + 528.
        For intRow = 0 To 63
            For intColumn = 0 To 63
                objStructure1B.Append(pstrFileName & vbTab & intColumn & vbTab & intRow)

                ' The flag stays True only when all eight bytes of the cell are zero. Such cells
                ' get index 0 and every other cell gets 255, which gives a 64x64 occupancy map.
                blnPixelNotTransparent = True

                For i = 0 To 7
                    objDumpFile.Write(Pad(Hex(Structure1Array1(intOffsetBMPImage + (512 * intRow) + (8 * intColumn) + i)), 2, "0") & " ")
                    objStructure1B.Append(vbTab & Pad(Hex(Structure1Array1(intOffsetBMPImage + (512 * intRow) + (8 * intColumn) + i)), 2, "0"))

                    If Structure1Array1(intOffsetBMPImage + (512 * intRow) + (8 * intColumn) + i) <> 0 Then
                        blnPixelNotTransparent = False
                    End If

                Next


                If blnPixelNotTransparent Then
                    fImage.SetPixel(intColumn, intRow, 0)
                Else
                    fImage.SetPixel(intColumn, intRow, 255)
                End If

                objStructure1B.Append(vbCrLf)
                objDumpFile.Write(vbTab)

            Next
            objDumpFile.WriteLine("")
        Next

        ' The column is written as x and the row as y, so the bitmap shows the grid in its stored
        ' row order.
        fImage.ExportToBMP(pstrOutputFolder & pstrFileName & " - Decoded" & "\Structure1B.bmp", fPalette)


        ' Header dword 4 points at a count byte. The entries start 4 bytes later, and count - 1
        ' dwords are read: a count of 5 gives four rows at +4 to +19, and a count of 0 or 1 gives
        ' none.
        objDumpFile.WriteLine("Structure1C: dwords. Number of dwords + 1 (1 byte): " & Structure1Array1(Structure1Header(4)))

        objDumpFile.WriteLine("Next 3 bytes: " & Structure1Array1(Structure1Header(4) + 1) & " " & Structure1Array1(Structure1Header(4) + 2) & " " & Structure1Array1(Structure1Header(4) + 3))

        For i = 0 To Structure1Array1(Structure1Header(4)) - 2
            objStructure1C.Append(pstrFileName & vbTab & i)
            For j = 0 To 3
                objDumpFile.Write(Pad(Hex(Structure1Array1(Structure1Header(4) + 4 + 4 * i + j)), 2, "0") & " ")
                objStructure1C.Append(vbTab & Pad(Hex(Structure1Array1(Structure1Header(4) + 4 + 4 * i + j)), 2, "0"))
            Next
            objStructure1C.Append(vbCrLf)
            objDumpFile.WriteLine("")
        Next

        ' Structure1D is a fixed 128 bytes at header dword 7. It goes to the dump only and into no
        ' merged table.
        objDumpFile.WriteLine("Structure1D: 128 bytes")
        For i = 0 To 127
            objDumpFile.Write(Pad(Hex(Structure1Array1(Structure1Header(7) + i)), 2, "0") & " ")
        Next
        objDumpFile.WriteLine("")

        objDumpFile.WriteLine("Structure1E: 16 bytes entries")
        blnFinished = False
        i = 0
        ' The entry whose first byte is 255 is written as well, and then the loop stops, so at
        ' least one entry is always emitted.
        Do While Not blnFinished
            objStructure1E.Append(pstrFileName & vbTab & i)
            For j = 0 To 15
                objDumpFile.Write(Pad(Hex(Structure1Array1(Structure1Header(10) + (16 * i) + j)), 2, "0") & " ")
                objStructure1E.Append(vbTab & Pad(Hex(Structure1Array1(Structure1Header(10) + (16 * i) + j)), 2, "0"))
            Next
            objStructure1E.Append(vbCrLf)
            objDumpFile.WriteLine("")
            If Structure1Array1(Structure1Header(10) + (16 * i)) = 255 Then
                blnFinished = True
            End If
            i = i + 1
        Loop

        objDumpFile.WriteLine("Structure1F")


        ' The Structure1F header is 16 bytes at header dword 11: two unnamed words, then six entry
        ' counts, each big-endian.
        intS1FUnknown1 = Structure1Array1(Structure1Header(11)) * 256 + Structure1Array1(Structure1Header(11) + 1)
        intS1FUnknown2 = Structure1Array1(Structure1Header(11) + 2) * 256 + Structure1Array1(Structure1Header(11) + 3)
        intNumberOfEntriesStructure1Fa = Structure1Array1(Structure1Header(11) + 4) * 256 + Structure1Array1(Structure1Header(11) + 5)
        intNumberOfEntriesStructure1Fb = Structure1Array1(Structure1Header(11) + 6) * 256 + Structure1Array1(Structure1Header(11) + 7)
        intNumberOfEntriesStructure1Fc = Structure1Array1(Structure1Header(11) + 8) * 256 + Structure1Array1(Structure1Header(11) + 9)
        intNumberOfEntriesStructure1Fd = Structure1Array1(Structure1Header(11) + 10) * 256 + Structure1Array1(Structure1Header(11) + 11)
        intNumberOfEntriesStructure1Fe = Structure1Array1(Structure1Header(11) + 12) * 256 + Structure1Array1(Structure1Header(11) + 13)
        intNumberOfEntriesStructure1Ff = Structure1Array1(Structure1Header(11) + 14) * 256 + Structure1Array1(Structure1Header(11) + 15)


        ' The six subtables sit back to back after that header, with entry sizes 8, 12, 16, 12, 12
        ' and 16 bytes. With 3 Fa entries and 2 Fb entries, Fb starts at H11 + 40 and Fc at H11 +
        ' 64.
        intOffsetStructure1Fa = Structure1Header(11) + 16
        intOffsetStructure1Fb = intOffsetStructure1Fa + 8 * intNumberOfEntriesStructure1Fa
        intOffsetStructure1Fc = intOffsetStructure1Fb + 12 * intNumberOfEntriesStructure1Fb
        intOffsetStructure1Fd = intOffsetStructure1Fc + 16 * intNumberOfEntriesStructure1Fc
        intOffsetStructure1Fe = intOffsetStructure1Fd + 12 * intNumberOfEntriesStructure1Fd
        intOffsetStructure1Ff = intOffsetStructure1Fe + 12 * intNumberOfEntriesStructure1Fe


        objDumpFile.WriteLine("intS1FUnknown1: " & intS1FUnknown1)
        objDumpFile.WriteLine("intS1FUnknown2: " & intS1FUnknown2)
        objDumpFile.WriteLine("intNumberOfEntriesStructure1Fa: " & intNumberOfEntriesStructure1Fa)
        objDumpFile.WriteLine("intNumberOfEntriesStructure1Fb: " & intNumberOfEntriesStructure1Fb)
        objDumpFile.WriteLine("intNumberOfEntriesStructure1Fc: " & intNumberOfEntriesStructure1Fc)
        objDumpFile.WriteLine("intNumberOfEntriesStructure1Fd: " & intNumberOfEntriesStructure1Fd)
        objDumpFile.WriteLine("intNumberOfEntriesStructure1Fe: " & intNumberOfEntriesStructure1Fe)
        objDumpFile.WriteLine("intNumberOfEntriesStructure1Ff: " & intNumberOfEntriesStructure1Ff)
        objDumpFile.WriteLine("intOffsetStructure1Fa: " & intOffsetStructure1Fa)
        objDumpFile.WriteLine("intOffsetStructure1Fb: " & intOffsetStructure1Fb)
        objDumpFile.WriteLine("intOffsetStructure1Fc: " & intOffsetStructure1Fc)
        objDumpFile.WriteLine("intOffsetStructure1Fd: " & intOffsetStructure1Fd)
        objDumpFile.WriteLine("intOffsetStructure1Fe: " & intOffsetStructure1Fe)
        objDumpFile.WriteLine("intOffsetStructure1Ff: " & intOffsetStructure1Ff)

        objDumpFile.WriteLine("Structure1Fa")
        ' These column titles go to the dump only. Fa rows are written in decimal, unlike the hex
        ' cells of the other tables.
        objDumpFile.WriteLine("Always10h" & vbTab & "XCoordinate" & vbTab & "YCoordinate" & vbTab & "TileLocation" & vbTab & "ItemNumber" & vbTab & "ItemAttribute1" & vbTab & "Always00h" & vbTab & "ItemAttribute2")
        For i = 0 To intNumberOfEntriesStructure1Fa - 1
            objStructure1Fa.Append(pstrFileName & vbTab & i & vbTab)
            objDumpFile.Write(Structure1Array1(intOffsetStructure1Fa + (8 * i) + 0) & vbTab)
            objDumpFile.Write(Structure1Array1(intOffsetStructure1Fa + (8 * i) + 1) & vbTab)
            objDumpFile.Write(Structure1Array1(intOffsetStructure1Fa + (8 * i) + 2) & vbTab)
            objDumpFile.Write(Structure1Array1(intOffsetStructure1Fa + (8 * i) + 3) & vbTab)
            objDumpFile.Write(Structure1Array1(intOffsetStructure1Fa + (8 * i) + 4) & vbTab)
            objDumpFile.Write(Structure1Array1(intOffsetStructure1Fa + (8 * i) + 5) & vbTab)
            objDumpFile.Write(Structure1Array1(intOffsetStructure1Fa + (8 * i) + 6) & vbTab)
            objDumpFile.Write(Structure1Array1(intOffsetStructure1Fa + (8 * i) + 7))
            objStructure1Fa.Append(Structure1Array1(intOffsetStructure1Fa + (8 * i) + 0) & vbTab)
            objStructure1Fa.Append(Structure1Array1(intOffsetStructure1Fa + (8 * i) + 1) & vbTab)
            objStructure1Fa.Append(Structure1Array1(intOffsetStructure1Fa + (8 * i) + 2) & vbTab)
            objStructure1Fa.Append(Structure1Array1(intOffsetStructure1Fa + (8 * i) + 3) & vbTab)
            objStructure1Fa.Append(Structure1Array1(intOffsetStructure1Fa + (8 * i) + 4) & vbTab)
            objStructure1Fa.Append(Structure1Array1(intOffsetStructure1Fa + (8 * i) + 5) & vbTab)
            objStructure1Fa.Append(Structure1Array1(intOffsetStructure1Fa + (8 * i) + 6) & vbTab)
            objStructure1Fa.Append(Structure1Array1(intOffsetStructure1Fa + (8 * i) + 7))
            objStructure1Fa.Append(vbCrLf)
            objDumpFile.WriteLine("")
        Next

        objDumpFile.WriteLine("Structure1Fb")
        For i = 0 To intNumberOfEntriesStructure1Fb - 1
            objStructure1Fb.Append(pstrFileName & vbTab & i)
            For j = 0 To 11
                objDumpFile.Write(Pad(Hex(Structure1Array1(intOffsetStructure1Fb + (12 * i) + j)), 2, "0") & " ")
                objStructure1Fb.Append(vbTab & Pad(Hex(Structure1Array1(intOffsetStructure1Fb + (12 * i) + j)), 2, "0"))
            Next
            objStructure1Fb.Append(vbCrLf)
            objDumpFile.WriteLine("")
        Next

        objDumpFile.WriteLine("Structure1Fc")
        For i = 0 To intNumberOfEntriesStructure1Fc - 1
            objStructure1Fc.Append(pstrFileName & vbTab & i)
            For j = 0 To 15
                objDumpFile.Write(Pad(Hex(Structure1Array1(intOffsetStructure1Fc + (16 * i) + j)), 2, "0") & " ")
                objStructure1Fc.Append(vbTab & Pad(Hex(Structure1Array1(intOffsetStructure1Fc + (16 * i) + j)), 2, "0"))
            Next
            objStructure1Fc.Append(vbCrLf)
            objDumpFile.WriteLine("")
        Next

        objDumpFile.WriteLine("Structure1Fd")
        For i = 0 To intNumberOfEntriesStructure1Fd - 1
            objStructure1Fd.Append(pstrFileName & vbTab & i)
            For j = 0 To 11
                objDumpFile.Write(Pad(Hex(Structure1Array1(intOffsetStructure1Fd + (12 * i) + j)), 2, "0") & " ")
                objStructure1Fd.Append(vbTab & Pad(Hex(Structure1Array1(intOffsetStructure1Fd + (12 * i) + j)), 2, "0"))
            Next
            objStructure1Fd.Append(vbCrLf)
            objDumpFile.WriteLine("")
        Next

        objDumpFile.WriteLine("Structure1Fe")
        For i = 0 To intNumberOfEntriesStructure1Fe - 1
            objStructure1Fe.Append(pstrFileName & vbTab & i)
            For j = 0 To 11
                objDumpFile.Write(Pad(Hex(Structure1Array1(intOffsetStructure1Fe + (12 * i) + j)), 2, "0") & " ")
                objStructure1Fe.Append(vbTab & Pad(Hex(Structure1Array1(intOffsetStructure1Fe + (12 * i) + j)), 2, "0"))
            Next
            objStructure1Fe.Append(vbCrLf)
            objDumpFile.WriteLine("")
        Next

        objDumpFile.WriteLine("Structure1Ff")
        For i = 0 To intNumberOfEntriesStructure1Ff - 1
            objStructure1Ff.Append(pstrFileName & vbTab & i)
            For j = 0 To 15
                objDumpFile.Write(Pad(Hex(Structure1Array1(intOffsetStructure1Ff + (16 * i) + j)), 2, "0") & " ")
                objStructure1Ff.Append(vbTab & Pad(Hex(Structure1Array1(intOffsetStructure1Ff + (16 * i) + j)), 2, "0"))
            Next
            objStructure1Ff.Append(vbCrLf)
            objDumpFile.WriteLine("")
        Next

        objDumpFile.WriteLine("Structure1G")
        ' A header dword 5 of zero means this file has no Structure1G, so neither 1G table gets
        ' rows from it.
        If Structure1Header(5) = 0 Then
            objDumpFile.WriteLine("This DGN file does not contain any data in Structure1G.")
        Else
            ' Relative to header dword 5, the word at +0 is the entry count and the word at +2 is
            ' the offset of Part2. For example, base 0x1000 with word 0x0124 puts Part2 at 0x1124.
            ' Part1 entries are 8 bytes, starting at +4.
            intNumberOfEntriesStructure1G = Structure1Array1(Structure1Header(5)) * 256 + Structure1Array1(Structure1Header(5) + 1)
            intOffsetStructure1GPart2 = (Structure1Array1(Structure1Header(5) + 2) * 256 + Structure1Array1(Structure1Header(5) + 3)) + Structure1Header(5)
            objDumpFile.WriteLine("intNumberOfEntriesStructure1G: " & intNumberOfEntriesStructure1G)
            objDumpFile.WriteLine("intOffsetStructure1GPart2: " & intOffsetStructure1GPart2)

            objDumpFile.WriteLine("Structure1GPart1")
            For i = 0 To intNumberOfEntriesStructure1G - 1
                objStructure1G1.Append(pstrFileName & vbTab & i)
                For j = 0 To 7
                    objDumpFile.Write(Pad(Hex(Structure1Array1(Structure1Header(5) + 4 + (8 * i) + j)), 2, "0") & " ")
                    objStructure1G1.Append(vbTab & Pad(Hex(Structure1Array1(Structure1Header(5) + 4 + (8 * i) + j)), 2, "0"))
                Next
                objStructure1G1.Append(vbCrLf)
                objDumpFile.WriteLine("")
            Next

            objDumpFile.WriteLine("Structure1GPart2")
            ' j is not reset between groups, so each group carries on from the record after the
            ' previous group's terminator. A group is a run of 4-byte records ending with a record
            ' that begins FF FF, and the terminator is included. There are count - 1 groups, so a
            ' count of 1 gives none.
            j = -1
            For i = 0 To intNumberOfEntriesStructure1G - 2
                objStructure1G2.Append(pstrFileName & " " & i & vbTab)
                Do
                    j = j + 1
                    For k = 0 To 3
                        objDumpFile.Write(Pad(Hex(Structure1Array1(intOffsetStructure1GPart2 + (4 * j) + k)), 2, "0") & " ")
                        objStructure1G2.Append(Pad(Hex(Structure1Array1(intOffsetStructure1GPart2 + (4 * j) + k)), 2, "0"))
                    Next
                    objStructure1G2.Append(vbTab)
                Loop Until (Structure1Array1(intOffsetStructure1GPart2 + (4 * j) + 0) = 255 And Structure1Array1(intOffsetStructure1GPart2 + (4 * j) + 1) = 255)

                objStructure1G2.Append(vbCrLf)
                objDumpFile.WriteLine("")
            Next


            ' Ends this file's Part2 rows with a line holding only the file name.
            objStructure1G2.Append(pstrFileName & vbCrLf)
        End If

        objDumpFile.WriteLine(vbCrLf & "**** Block: Structure2 (Textures)")
        objDumpFile.WriteLine("Texture descriptors")
        ' The first descriptor is read on its own because its field 6 fixes how many descriptors
        ' there are.
        objStructure2.Append(pstrFileName & vbTab & "0")

        ReDim Structure2Line0(7)
        strTemp1 = ""

        ' A descriptor is six words followed by two dwords, 20 bytes in all.
        For j = 0 To 5
            Structure2Line0(j) = ReadWordOfData
            objStructure2.Append(vbTab & Pad(Hex(Structure2Line0(j)), 4, "0"))
            strTemp1 = strTemp1 & Structure2Line0(j) & vbTab
        Next

        For j = 6 To 7
            Structure2Line0(j) = ReadDWordOfData
            objStructure2.Append(vbTab & Pad(Hex(Structure2Line0(j)), 8, "0"))
            strTemp1 = strTemp1 & Structure2Line0(j) & vbTab
        Next

        objStructure2.Append(vbCrLf)
        objDumpFile.WriteLine(strTemp1)


        ' Field 6 of the first descriptor, divided by 20, is the descriptor count, and minus 1 it
        ' is the last index. Field 6 = 60 gives 60\20 - 1 = 2, which means descriptors 0 to 2 and
        ' texture data starting at byte 60.
        intNumberOfTotalStructure2Entries = (Structure2Line0(6) \ 20) - 1

        ReDim Structure2Array(intNumberOfTotalStructure2Entries, 7)

        'Read in: RowNumber being 0...

        For j = 0 To 7
            Structure2Array(0, j) = Structure2Line0(j)
        Next
        ' Maps field 2 to field 7, the position of a palette. Textures of type 8 look their
        ' palette up here by their own field 2.
        If Structure2Array(0, 7) <> 0 Then objTexturePalettes.Add(Structure2Array(0, 2), Structure2Array(0, 7))

        'Read in: RowNumbers being 1...intNumberOfTotalStructure2Entries
        For i = 1 To intNumberOfTotalStructure2Entries
            strTemp1 = ""
            objStructure2.Append(pstrFileName & vbTab & i)

            For j = 0 To 5
                Structure2Array(i, j) = ReadWordOfData
                objStructure2.Append(vbTab & Pad(Hex(Structure2Array(i, j)), 4, "0"))
                strTemp1 = strTemp1 & Structure2Array(i, j) & vbTab
            Next

            For j = 6 To 7
                Structure2Array(i, j) = ReadDWordOfData
                objStructure2.Append(vbTab & Pad(Hex(Structure2Array(i, j)), 8, "0"))
                strTemp1 = strTemp1 & Structure2Array(i, j) & vbTab
            Next

            If Structure2Array(i, 7) <> 0 Then
                ' Dictionary.Add replaces an existing key's value, so of two descriptors with the
                ' same field 2 and a nonzero field 7 the later one's field 7 is kept.
                objTexturePalettes.Add(Structure2Array(i, 2), Structure2Array(i, 7))
            End If

            objStructure2.Append(vbCrLf)
            objDumpFile.WriteLine(strTemp1)
        Next

        objDumpFile.WriteLine("Number of color palettes for textures: " & objTexturePalettes.Count)

        'Now it's time to read in the raw image data...

        'First we estimate it's size...

        'My temporary figuring it out method...
        intTextureRawDataSize = intOffsetStructure3 - (20 * (intNumberOfTotalStructure2Entries + 1))
        objDumpFile.WriteLine("intTextureRawDataSize: " & intTextureRawDataSize)
        ' The descriptors take 20*(n+1) bytes, and the rest of intOffsetStructure3 is texture
        ' data. With intOffsetStructure3 = 32768 and n = 2, that is 32768 - 60 = 32708 bytes.
        ReDim TextureRawDataArray(intTextureRawDataSize - 1)

        'Load in the raw Texture data
        For i = 0 To UBound(TextureRawDataArray) Step 1
            ' After this loop the stream sits intOffsetStructure3 bytes past the start of
            ' Structure2.
            TextureRawDataArray(i) = ReadByteOfData
        Next i

        fPalette = New Palette
        ' One 16-entry palette is refilled for each type-8 texture and reused, and one image
        ' object is re-set for each texture.
        fPalette.SetProperties(16, 5)

        fImage = New Image

        'This part does the writing of the texture directly (or through the palette trick)...
        For i = 0 To intNumberOfTotalStructure2Entries Step 1
            ' Field 1 = 8 selects 4-bit indexed pixels with a palette from the dictionary. Any
            ' other value is read as 16-bit direct colour and written as a 24-bit image.
            If Structure2Array(i, 1) = 8 Then
                'This texture has a separate palette...
                strTemp1 = ""
                For j = 0 To 15
                    ' Fields 6 and 7 count from the start of Structure2, so subtracting the
                    ' 20*(n+1) descriptor bytes turns them into indices into TextureRawDataArray.
                    ' A palette at 256 with n = 2 starts at index 196, and colour j is at 196 +
                    ' 2j.
                    intPositionOfStartOfPaletteTable = objTexturePalettes(Structure2Array(i, 2))
                    strTemp2 = 256 * TextureRawDataArray(intPositionOfStartOfPaletteTable - (20 * (intNumberOfTotalStructure2Entries + 1)) + (2 * j)) + TextureRawDataArray(intPositionOfStartOfPaletteTable - (20 * (intNumberOfTotalStructure2Entries + 1)) + (2 * j) + 1)
                    ' The big-endian 16-bit colour is split into 5-bit fields: bits 0-4, 5-9 and
                    ' 10-14, in that argument order. Bit 15 is dropped. For example, 0x7C00 gives
                    ' 0, 0, 31.
                    fPalette.SetColor(j, strTemp2 And &H1F, (strTemp2 \ &H20) And &H1F, (strTemp2 \ &H400) And &H1F, 0)
                Next

                ' Field 3 is the width and field 4 the height.
                fImage.SetProperties(Structure2Array(i, 3), Structure2Array(i, 4), 4)
                For j = 0 To Structure2Array(i, 4) - 1
                    ' Each byte holds two pixels, with the high nibble on the left, so a row 32
                    ' pixels wide takes 16 bytes.
                    For k = 0 To (Structure2Array(i, 3) / 2) - 1
                        strTemp1 = TextureRawDataArray(Structure2Array(i, 6) - (20 * (intNumberOfTotalStructure2Entries + 1)) + ((j * (Structure2Array(i, 3) / 2)) + k))
                        fImage.SetPixel((2 * k), j, (strTemp1 \ 16) And &HF)
                        fImage.SetPixel((2 * k) + 1, j, strTemp1 And &HF)
                    Next
                Next
                ' The X3D output below links to textures by this same "Texture " name with its
                ' padded index, so the two must change together.
                fImage.ExportToBMP(pstrOutputFolder & pstrFileName & " - Decoded" & "\Texture " & Pad(i, 3, "0") & ".bmp", fPalette)

            Else
                fImage.SetProperties(Structure2Array(i, 3), Structure2Array(i, 4), 24)

                For j = 0 To Structure2Array(i, 4) - 1
                    For k = 0 To (Structure2Array(i, 3)) - 1
                        ' Two bytes per pixel, big-endian: pixel (k, j) starts at base +
                        ' 2*(j*width + k).
                        strTemp2 = TextureRawDataArray(Structure2Array(i, 6) - (20 * (intNumberOfTotalStructure2Entries + 1)) + (2 * ((j * Structure2Array(i, 3)) + k))) * 256 + TextureRawDataArray(Structure2Array(i, 6) - (20 * (intNumberOfTotalStructure2Entries + 1)) + (2 * ((j * Structure2Array(i, 3)) + k)) + 1)
                        ' Each 5-bit field is scaled by 255\31: 31 becomes 255, and 16 becomes
                        ' 4080\31 = 131. The low field goes to the low byte, the middle field
                        ' times 256, and the high field times 65536.
                        fImage.SetPixel(k, j, ((strTemp2 And &H1F) * &HFF \ &H1F) + ((((strTemp2 \ &H20) And &H1F) * &HFF \ &H1F) * &H100) + ((((strTemp2 \ &H400) And &H1F) * &HFF \ &H1F) * &H10000))
                    Next
                Next
                ' No palette is passed because the 24-bit pixels carry their colour directly.
                fImage.ExportToBMP(pstrOutputFolder & pstrFileName & " - Decoded" & "\Texture " & Pad(i, 3, "0") & ".bmp", Nothing)
            End If
        Next

        'Now, let's move to the next block of data

        objDataFile.Read(intOffsetStructure1F - intOffsetStructure3)

        objDumpFile.WriteLine(vbCrLf & "*** Block: Structure3")

        ' A raw copy of the Structure3 block, read from where the skip above left the stream.
        fItem = objFileSystemObject.OpenTextFile(pstrOutputFolder & pstrFileName & " - Decoded" & "\Structure3.bin", Scripting.IOMode.ForWriting, True)

        For i = 0 To UBound(Structure3Array1)
            Structure3Array1(i) = ReadByteOfData
            fItem.Write(ChrW(Structure3Array1(i)))
        Next

        fItem.Close()

        ' Byte 0 holds a big-endian count, followed by that many big-endian dword offsets from
        ' byte 4. A count of 2 puts the offsets at bytes 4 to 11. Each offset is an index into
        ' Structure3Array1.
        intStructure3NumberOfOffsets = (Structure3Array1(0) * 256 + Structure3Array1(1)) * 65536 + Structure3Array1(2) * 256 + Structure3Array1(3)

        objDumpFile.WriteLine("intStructure3NumberOfOffsets :" & intStructure3NumberOfOffsets)
        objDumpFile.WriteLine("Offsets:")

        ReDim StructureOffsets(intStructure3NumberOfOffsets - 1)

        For i = 0 To (intStructure3NumberOfOffsets - 1)
            strTemp1 = (Structure3Array1(4 * i + 4) * 256 + Structure3Array1(4 * i + 5)) * 65536 + Structure3Array1(4 * i + 6) * 256 + Structure3Array1(4 * i + 7)
            StructureOffsets(i) = strTemp1
            objDumpFile.WriteLine(Pad(Hex(strTemp1), 8, "0"))
        Next

        objDumpFile.WriteLine("Sizes:")
        For i = 0 To (intStructure3NumberOfOffsets - 1)
            objDumpFile.WriteLine("Structure3 entry #" & i & ". Starting Offset: " & Pad(Hex(StructureOffsets(i)), 8, "0"))
            ' Each model header is 40 bytes: a flags dword, two count words, then eight dwords.
            ' The 3a, 3b and 3c offsets among them are used directly as indices into the whole
            ' block, not relative to the model header.
            intUnknownFlags = (Structure3Array1(StructureOffsets(i)) * 256 + Structure3Array1(StructureOffsets(i) + 1)) * 65536 + Structure3Array1(StructureOffsets(i) + 2) * 256 + Structure3Array1(StructureOffsets(i) + 3)
            intNumberOfEntriesStructure3a = Structure3Array1(StructureOffsets(i) + 4) * 256 + Structure3Array1(StructureOffsets(i) + 5)
            intNumberOfEntriesStructure3bc = Structure3Array1(StructureOffsets(i) + 6) * 256 + Structure3Array1(StructureOffsets(i) + 7)
            intOffsetStructure3a = (Structure3Array1(StructureOffsets(i) + 8) * 256 + Structure3Array1(StructureOffsets(i) + 9)) * 65536 + Structure3Array1(StructureOffsets(i) + 10) * 256 + Structure3Array1(StructureOffsets(i) + 11)
            intStructure3HeaderValue1 = (Structure3Array1(StructureOffsets(i) + 12) * 256 + Structure3Array1(StructureOffsets(i) + 13)) * 65536 + Structure3Array1(StructureOffsets(i) + 14) * 256 + Structure3Array1(StructureOffsets(i) + 15)
            intOffsetStructure3b = (Structure3Array1(StructureOffsets(i) + 16) * 256 + Structure3Array1(StructureOffsets(i) + 17)) * 65536 + Structure3Array1(StructureOffsets(i) + 18) * 256 + Structure3Array1(StructureOffsets(i) + 19)
            intOffsetStructure3c = (Structure3Array1(StructureOffsets(i) + 20) * 256 + Structure3Array1(StructureOffsets(i) + 21)) * 65536 + Structure3Array1(StructureOffsets(i) + 22) * 256 + Structure3Array1(StructureOffsets(i) + 23)
            intStructure3HeaderValue2 = (Structure3Array1(StructureOffsets(i) + 24) * 256 + Structure3Array1(StructureOffsets(i) + 25)) * 65536 + Structure3Array1(StructureOffsets(i) + 26) * 256 + Structure3Array1(StructureOffsets(i) + 27)
            intStructure3HeaderValue3 = (Structure3Array1(StructureOffsets(i) + 28) * 256 + Structure3Array1(StructureOffsets(i) + 29)) * 65536 + Structure3Array1(StructureOffsets(i) + 30) * 256 + Structure3Array1(StructureOffsets(i) + 31)
            intStructure3HeaderValue4 = (Structure3Array1(StructureOffsets(i) + 32) * 256 + Structure3Array1(StructureOffsets(i) + 33)) * 65536 + Structure3Array1(StructureOffsets(i) + 34) * 256 + Structure3Array1(StructureOffsets(i) + 35)
            intStructure3HeaderValue5 = (Structure3Array1(StructureOffsets(i) + 36) * 256 + Structure3Array1(StructureOffsets(i) + 37)) * 65536 + Structure3Array1(StructureOffsets(i) + 38) * 256 + Structure3Array1(StructureOffsets(i) + 39)

            objDumpFile.WriteLine("intUnknownFlags: " & intUnknownFlags)
            objDumpFile.WriteLine("intNumberOfEntriesStructure3a: " & intNumberOfEntriesStructure3a)
            objDumpFile.WriteLine("intNumberOfEntriesStructure3bc: " & intNumberOfEntriesStructure3bc)
            objDumpFile.WriteLine("intOffsetStructure3a: " & Pad(Hex(intOffsetStructure3a), 4, "0"))
            objDumpFile.WriteLine("intStructure3HeaderValue1: " & intStructure3HeaderValue1)
            objDumpFile.WriteLine("intOffsetStructure3b: " & Pad(Hex(intOffsetStructure3b), 4, "0"))
            objDumpFile.WriteLine("intOffsetStructure3c: " & Pad(Hex(intOffsetStructure3c), 4, "0"))
            objDumpFile.WriteLine("intStructure3HeaderValue2: " & intStructure3HeaderValue2)
            objDumpFile.WriteLine("intStructure3HeaderValue3: " & intStructure3HeaderValue3)
            objDumpFile.WriteLine("intStructure3HeaderValue4: " & intStructure3HeaderValue4)
            objDumpFile.WriteLine("intStructure3HeaderValue5: " & intStructure3HeaderValue5)

            'Lists the vertices (scaled by 65536)

            ReDim Structure3aArray1(intNumberOfEntriesStructure3a, 2)
            ReDim Structureb1(intNumberOfEntriesStructure3bc, 5)
            ReDim Structurec1(intNumberOfEntriesStructure3bc, 2)

            objDumpFile.WriteLine("Structure3a (vertices) - " & intNumberOfEntriesStructure3a & " entries")
            For k = 0 To (intNumberOfEntriesStructure3a - 1)
                objStructure3a.Append(pstrFileName & vbTab & i & vbTab & k)
                For j = 0 To 2
                    ' A vertex is 12 bytes of three signed 32-bit big-endian values. Values of
                    ' 2^31 or more have 2^32 subtracted, so 0xFFFF0000 becomes -65536, which
                    ' prints as -1 after dividing by 65536. The array keeps the undivided value.
                    strTemp1 = (Structure3Array1(intOffsetStructure3a + (12 * k) + (4 * j) + 0) * 256 + Structure3Array1(intOffsetStructure3a + (12 * k) + (4 * j) + 1)) * 65536 + Structure3Array1(intOffsetStructure3a + (12 * k) + (4 * j) + 2) * 256 + Structure3Array1(intOffsetStructure3a + (12 * k) + (4 * j) + 3)
                    If strTemp1 >= 2147483648 Then
                        strTemp1 = strTemp1 - 4294967296
                    End If

                    Structure3aArray1(k, j) = strTemp1
                    objDumpFile.Write(Math.Round(strTemp1 / 65536, 4) & ", ")
                    objStructure3a.Append(vbTab & Math.Round(strTemp1 / 65536, 4) & vbTab & Pad(Hex(Structure3Array1(intOffsetStructure3a + (12 * k) + (4 * j) + 0)), 2, "0") & Pad(Hex(Structure3Array1(intOffsetStructure3a + (12 * k) + (4 * j) + 1)), 2, "0") & Pad(Hex(Structure3Array1(intOffsetStructure3a + (12 * k) + (4 * j) + 2)), 2, "0") & Pad(Hex(Structure3Array1(intOffsetStructure3a + (12 * k) + (4 * j) + 3)), 2, "0"))
                Next
                objStructure3a.Append(vbCrLf)
                objDumpFile.WriteLine("")
            Next

            objDumpFile.WriteLine("Structure3b (Faces) - " & intNumberOfEntriesStructure3bc & " entries")
            For k = 0 To (intNumberOfEntriesStructure3bc - 1)
                objStructure3b.Append(pstrFileName & vbTab & i & vbTab & k)
                For j = 0 To 3
                    ' A face record is 12 bytes: four words that index the vertex table, then two
                    ' words kept as 4-digit hex strings. The X3D step tests the first two
                    ' characters of the last string.
                    strTemp1 = Structure3Array1(intOffsetStructure3b + (12 * k) + (2 * j)) * 256 + Structure3Array1(intOffsetStructure3b + (12 * k) + (2 * j) + 1)
                    Structureb1(k, j) = strTemp1
                    objDumpFile.Write(strTemp1 & " ")
                    objStructure3b.Append(vbTab & strTemp1)
                Next
                For j = 4 To 5
                    strTemp1 = Pad(Hex((Structure3Array1(intOffsetStructure3b + (12 * k) + (2 * j)) * 256 + Structure3Array1(intOffsetStructure3b + (12 * k) + (2 * j) + 1))), 4, "0")
                    Structureb1(k, j) = strTemp1
                    objDumpFile.Write(strTemp1 & " ")
                    objStructure3b.Append(vbTab & strTemp1)
                Next
                objStructure3b.Append(vbCrLf)
                objDumpFile.WriteLine("")
            Next

            objDumpFile.WriteLine("Structure3c (Face normal vectors?) - " & intNumberOfEntriesStructure3bc & " entries")
            For k = 0 To (intNumberOfEntriesStructure3bc - 1)
                objStructure3c.Append(pstrFileName & vbTab & i & vbTab & k)
                For j = 0 To 2
                    ' Uses the same 12-byte signed fixed-point layout as the vertices, at the 3c
                    ' offset.
                    strTemp1 = (Structure3Array1(intOffsetStructure3c + (12 * k) + (4 * j) + 0) * 256 + Structure3Array1(intOffsetStructure3c + (12 * k) + (4 * j) + 1)) * 65536 + Structure3Array1(intOffsetStructure3c + (12 * k) + (4 * j) + 2) * 256 + Structure3Array1(intOffsetStructure3c + (12 * k) + (4 * j) + 3)
                    If strTemp1 >= 2147483648 Then
                        strTemp1 = strTemp1 - 4294967296
                    End If
                    Structurec1(k, j) = strTemp1
                    objDumpFile.Write(Math.Round(strTemp1 / 65536, 4) & ", ")
                    objStructure3c.Append(vbTab & Math.Round(strTemp1 / 65536, 4) & vbTab & Pad(Hex(Structure3Array1(intOffsetStructure3c + (12 * k) + (4 * j) + 0)), 2, "0") & Pad(Hex(Structure3Array1(intOffsetStructure3c + (12 * k) + (4 * j) + 1)), 2, "0") & Pad(Hex(Structure3Array1(intOffsetStructure3c + (12 * k) + (4 * j) + 2)), 2, "0") & Pad(Hex(Structure3Array1(intOffsetStructure3c + (12 * k) + (4 * j) + 3)), 2, "0"))
                Next
                objStructure3c.Append(vbCrLf)
                objDumpFile.WriteLine("")
            Next

            objDumpFile.WriteLine("")

            'X3D File stuff...
            strOutput = "<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & "?>" & vbCrLf
            strOutput = strOutput & "<!DOCTYPE X3D PUBLIC " & Chr(34) & "ISO//Web3D//DTD X3D 3.0//EN" & Chr(34) & " " & Chr(34) & "http://www.web3d.org/specifications/x3d-3.0.dtd" & Chr(34) & ">" & vbCrLf
            strOutput = strOutput & "<X3D profile='Interchange' version='3.0' xmlns:xsd='http://www.w3.org/2001/XMLSchema-instance' xsd:noNamespaceSchemaLocation='http://www.web3d.org/specifications/x3d-3.0.xsd'>" & vbCrLf
            strOutput = strOutput & "  <head>" & vbCrLf
            strOutput = strOutput & "  </head>" & vbCrLf
            strOutput = strOutput & "  <Scene>" & vbCrLf
            ' Vertex coordinates are written unscaled, so the viewpoint uses the same units: 65536
            ' is one unit and 524288 is eight.
            strOutput = strOutput & "    <Viewpoint description='Far away' position='0 65536 524288'/>" & vbCrLf
            strOutput = strOutput & "    <Group>" & vbCrLf

            For k = 0 To (intNumberOfEntriesStructure3bc - 1)

                ' Only the first three vertex indices of the face go into the normal.
                dblX1 = Structure3aArray1(Structureb1(k, 0), 0)
                dblY1 = Structure3aArray1(Structureb1(k, 0), 1)
                dblZ1 = Structure3aArray1(Structureb1(k, 0), 2)

                dblX2 = Structure3aArray1(Structureb1(k, 1), 0)
                dblY2 = Structure3aArray1(Structureb1(k, 1), 1)
                dblZ2 = Structure3aArray1(Structureb1(k, 1), 2)

                dblX3 = Structure3aArray1(Structureb1(k, 2), 0)
                dblY3 = Structure3aArray1(Structureb1(k, 2), 1)
                dblZ3 = Structure3aArray1(Structureb1(k, 2), 2)

                ' This is the cross product (P3 - P2) x (P1 - P2).
                dblNormalX = ((dblZ1 - dblZ2) * (dblY3 - dblY2)) - ((dblY1 - dblY2) * (dblZ3 - dblZ2))
                dblNormalY = ((dblX1 - dblX2) * (dblZ3 - dblZ2)) - ((dblZ1 - dblZ2) * (dblX3 - dblX2))
                dblNormalZ = ((dblY1 - dblY2) * (dblX3 - dblX2)) - ((dblX1 - dblX2) * (dblY3 - dblY2))

                ' A zero vector, which comes from repeated or collinear vertices, is left as is,
                ' so it is never divided by a zero length.
                If dblNormalX = 0 And dblNormalY = 0 And dblNormalZ = 0 Then

                Else
                    dblLength = Math.Sqrt(dblNormalX ^ 2 + dblNormalY ^ 2 + dblNormalZ ^ 2)
                    dblNormalX = Math.Round(dblNormalX / dblLength, 3)
                    dblNormalY = Math.Round(dblNormalY / dblLength, 3)
                    dblNormalZ = Math.Round(dblNormalZ / dblLength, 3)
                End If


                strOutput = strOutput & "      <Shape>" & vbCrLf
                strOutput = strOutput & "        <Appearance>" & vbCrLf
                ' "00xx" links to the texture whose index is the hex xx ("000A" gives Texture
                ' 010.bmp), "08xx" gives a fixed orange, and any other value is read as a 15-bit
                ' colour.
                If Left(Structureb1(k, 5), 2) = "00" Then
                    strOutput = strOutput & "          <ImageTexture url='Texture " & Pad(CLng("&H" & Right(Structureb1(k, 5), 2)), 3, "0") & ".bmp'/>" & vbCrLf & "          <Material diffuseColor='0 0.5 1'/>" & vbCrLf
                Else
                    If Left(Structureb1(k, 5), 2) = "08" Then
                        strOutput = strOutput & "          <Material diffuseColor='1 0.5 0'/>" & vbCrLf
                    Else

                        ' Each 5-bit field divided by 31 gives a 0-1 level, so "7FFF" gives 1 1 1
                        ' and a field of 16 gives about 0.516.
                        lngTemp2 = CLng("&H" & Structureb1(k, 5))

                        bytR = (lngTemp2 And &H1F) / &H1F
                        bytG = ((lngTemp2 \ &H20) And &H1F) / &H1F
                        bytB = ((lngTemp2 \ &H400) And &H1F) / &H1F


                        strOutput = strOutput & "          <Material diffuseColor='" & bytR & " " & bytG & " " & bytB & "'/>" & vbCrLf
                    End If
                End If

                dblFaceNormalX = Math.Round(Structurec1(k, 0) / 65536, 3)
                dblFaceNormalY = Math.Round(Structurec1(k, 1) / 65536, 3)
                dblFaceNormalZ = Math.Round(Structurec1(k, 2) / 65536, 3)


                strOutput = strOutput & "        </Appearance>" & vbCrLf
                ' Each face is a four-corner polygon. texCoordIndex lists the texture corners in
                ' reverse order, and solid='false' renders both sides.
                strOutput = strOutput & "        <IndexedFaceSet " & "coordIndex='0 1 2 3' solid='false' texCoordIndex='3 2 1 0'>" & vbCrLf

                strOutput = strOutput & "          <Coordinate point='"

                strVertexData = ""

                ' Writes the four vertices named by fields 0 to 3 as raw fixed-point values. Trim
                ' removes the leading space from the first one.
                For j = 0 To 3
                    For intCoordinate = 0 To 2
                        strVertexData = strVertexData & " " & Structure3aArray1(Structureb1(k, j), intCoordinate)
                    Next
                Next

                strOutput = strOutput & Trim(strVertexData) & "'/>" & vbCrLf

                ' The corners of the unit square, chosen by texCoordIndex above.
                strOutput = strOutput & "          <TextureCoordinate point='0 0 1 0 1 1 0 1'/>" & vbCrLf

                strVertexData = ""

                For j = 0 To 2
                    ' Replace turns a comma decimal separator into a dot.
                    strVertexData = strVertexData & " " & Replace(Math.Round(Structurec1(k, j) / 65536, 3), ",", ".")
                Next

                strOutput = strOutput & "        </IndexedFaceSet>" & vbCrLf
                strOutput = strOutput & "      </Shape>" & vbCrLf
            Next

            strOutput = strOutput & "   </Group>" & vbCrLf
            strOutput = strOutput & "  </Scene>" & vbCrLf
            strOutput = strOutput & "</X3D>"

            ' One Model<i>.x3d per Structure3 offset, overwritten on each run.
            objX3DFile = objFileSystemObject.OpenTextFile(pstrOutputFolder & pstrFileName & " - Decoded" & "\Model" & i & ".x3d", Scripting.IOMode.ForWriting, True)

            objX3DFile.Write(strOutput)

            objX3DFile.Close()


        Next

        objDumpFile.WriteLine("")
        ' The input and the dump are closed only after every model is written.
        objDataFile.Close()
        objDumpFile.Close()

    End Sub


End Module
