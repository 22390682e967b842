' Unpacks a "RES*" container into a "<name> - Decoded" output folder and writes a text dump log
' beside it. DecodeRES reads the container header and a table of block ID, size and offset
' entries. It then walks the blocks in table order, checks each block's repeated ID and size
' against the table, and dispatches on the ID to build bitmaps, HTML tables or raw .bin dumps.
' Reading is strictly sequential, so each case must consume exactly its block's bytes for the next
' ID check to line up. PLRD only fills a module-level array, and its table is written only when a
' later TABL block is decoded.
Partial Module Module1


 ''' <summary>
 ''' pstrFolder and pstrFileName locate the input. pstrOutputFolder is joined directly to the file
 ''' name with no separator added, so it must already end with one. Every output goes under
 ''' pstrOutputFolder, most of it in the "&lt;name&gt; - Decoded" folder.
 ''' </summary>
 Sub DecodeRES(ByVal pstrFolder, ByVal pstrFileName, ByVal pstrOutputFolder)
        Dim intItem
        Dim intIndex
        Dim intSize
        Dim strBlockID()
        Dim intBlockFileSize()
        Dim intBlockOffset()
        Dim intNumberOfParts
        Dim intUnknown
        Dim objItem
        Dim i, ii, jj
        Dim objOneSubImage
        Dim objOneImage
        Dim arrOneImageData()
        Dim intNumberOfWords
        Dim arrHeaderStringArray(,)
        Dim intNumberOfStrings
        Dim intTextDataSize
        Dim strOutputData
        Dim arrStringStartOffset()
        Dim pixel8X8
        Dim intImageWidth, intImageHeight
        Dim strInput
        Dim colKeys As IEnumerable, strKey As String
        Dim arrStringToTranslate()
        Dim arrTranslatedString()
        Dim blnEndOfString
        Dim objOneLine
        Dim arrPreviousTranslatedString()
        Dim intPosition
        Dim intLenOfCode
        Dim objPalette
        Dim strDimension()
        Dim intImageHeight2
        Dim strDataValue As String
        Dim arrOrderedColumns()
        Dim arrOrderedColumnsASCII()
        Dim intTemp
        Dim arrUCSChars() As String
        Dim arrOneStringHexCodes

        Console.WriteLine(pstrFileName)


        ' True lets a ForWriting open create the file.
        objDataFile = objFileSystemObject.OpenTextFile(pstrFolder & "\" & pstrFileName, Scripting.IOMode.ForReading, False)

        ' The folder is created only if it is missing, so rerunning over the same output folder
        ' overwrites files in place instead of failing.
        If objFileSystemObject.FolderExists(pstrOutputFolder & pstrFileName & " - Decoded") = False Then objFileSystemObject.CreateFolder(pstrOutputFolder & pstrFileName & " - Decoded")
        ' The dump log is recreated on each run. It receives the header, the block table, the
        ' title tilemap words, every decoded text token and the per-block character report.
        objDumpFile = objFileSystemObject.OpenTextFile(pstrOutputFolder & pstrFileName & " - Decoded\zzzz Dump.txt", Scripting.IOMode.ForWriting, True)

        Dim intItemID, intFileSize, intOffsetOfData

        'Read in the RES* stuff
        strInput = objDataFile.Read(4)
        ' A wrong magic value only raises a message box. Reading then carries on from the same
        ' position.
        If strInput <> "RES*" Then MsgBox("Wrong file format! Not a RES* file!")
        ' Header layout after the 4-byte magic: a double word with the total file size, a word
        ' with the block count and a word that is logged but never used.
        intFileSize = ReadDWordOfData() 'Double-word: file size
        intNumberOfParts = ReadWordOfData()
        intUnknown = ReadWordOfData()

        ' ReDim with the count as upper bound gives count+1 slots. The table loop below fills all
        ' of them, while the decode loop uses only the first count. TEXT blocks use the extra
        ' entry as the end offset of the block before it.
        ReDim strBlockID(intNumberOfParts), intBlockFileSize(intNumberOfParts), intBlockOffset(intNumberOfParts)
        objDumpFile.WriteLine("BlockID: " & strInput & vbNewLine & "FileSize: " & intFileSize & vbNewLine & "NumberOfParts: " & intNumberOfParts & vbNewLine & "UnusedHeaderword: " & intUnknown & vbNewLine)

        'Read in the blocks
        objDumpFile.WriteLine("Header")
        ' Each table entry is 12 bytes: a 4-character ID, a double-word size and a double-word
        ' offset. For example, a count of 8 reads 9 entries, or 108 bytes.
        For i = 0 To intNumberOfParts
            strBlockID(i) = objDataFile.Read(4)
            intBlockFileSize(i) = ReadDWordOfData()
            intBlockOffset(i) = ReadDWordOfData()
            objDumpFile.WriteLine(strBlockID(i) & vbTab & intBlockFileSize(i) & vbTab & intBlockOffset(i))
        Next


        'Decode the data itself
        Dim FileOut As String
        ' The blocks are read back to back in table order, starting right after the table. Offsets
        ' are never used to seek, so a block that does not consume exactly its own bytes misaligns
        ' every later block.
        For i = 0 To intNumberOfParts - 1
            strInput = objDataFile.Read(4)

            ' Each block starts with 8 bytes that repeat its table ID and size. This is why the
            ' size sums further down subtract 8. A mismatch only warns.
            If strInput <> strBlockID(i) Then MsgBox("The ID of block " & i & " in the file does not correspond to header block declaration")

            ' strInput is reused here to hold the numeric size read from the block.
            strInput = ReadDWordOfData()
            If strInput <> intBlockFileSize(i) Then MsgBox("The index of block " & i & " in the file does not correspond to header block declaration")


            ' IDs not matched by a case below fall through to the raw .bin dump.
            Select Case strBlockID(i)

                Case "MAPD"
                    Dim fTitleCG As Object
                    Dim intX, intY
                    Dim arrTitleCGTiles()
                    Dim arrTitleScreenTilemaps(4, 3585) As Object

                    'This is the TITLE.CG file
                    'The image is stored as 8x8 tiles
                    fTitleCG = objFileSystemObject.OpenTextFile(pstrFolder & "\" & pstrFileName & "\..\TITLE.CG", Scripting.IOMode.ForReading, False)
                    'Load all the tiles, and put it in a form of 1x [numberoftiles]
                    ReDim arrTitleCGTiles(5248)
                    ' TITLE.CG is read from the folder that holds the RES file. It supplies 5249
                    ' tiles of 8x8 pixels at 4 bits per pixel, so each tile takes 32 bytes.
                    For j = 0 To UBound(arrTitleCGTiles)
                        arrTitleCGTiles(j) = New Image
                        arrTitleCGTiles(j).SetProperties(8, 8, 4)

                        For intY = 0 To 7 'The relative tile Y
                            For intX = 0 To 3 'The relative tile X
                                ' AscW on the one-character read is taken as the raw byte value.
                                pixel8X8 = AscW(fTitleCG.Read(1))
                                ' Each byte holds two pixels, with the high nibble on the left.
                                ' For example, byte 163 (A3 hex) gives (163 And 240)\16 = 10 for
                                ' the left pixel and 163 And 15 = 3 for the right.
                                arrTitleCGTiles(j).SetPixel(2 * intX, intY, (pixel8X8 And 240) \ 16)
                                arrTitleCGTiles(j).SetPixel(2 * intX + 1, intY, pixel8X8 And 15)
                            Next
                        Next
                    Next
                    fTitleCG.Close()


                    ' These 56 bytes at the start of the MAPD data are skipped and not
                    ' interpreted.
                    objDataFile.Read(56)

                    ' Five tilemaps are read, each as 1793 pairs of words, which is 3586 words and
                    ' fills columns 0 to 3585.
                    For k = 0 To 4
                        objDumpFile.WriteLine("TitleTilemaps")
                        For j = 0 To 1792
                            arrTitleScreenTilemaps(k, 2 * j) = ReadWordOfData()
                            arrTitleScreenTilemaps(k, (2 * j) + 1) = ReadWordOfData()
                            ' In VB arithmetic binds tighter than And, so "And 512 - 1" is "And
                            ' 511". For example, the word 4660 (1234 hex) logs 4660, then 52, then
                            ' (4660 And 65024)\256 = 4608\256 = 18.
                            objDumpFile.WriteLine(arrTitleScreenTilemaps(k, 2 * j) & vbTab & arrTitleScreenTilemaps(k, (2 * j) + 1) & vbTab & (arrTitleScreenTilemaps(k, (2 * j) + 1) And 512 - 1) & vbTab & ((arrTitleScreenTilemaps(k, (2 * j) + 1) And 65024) \ 256))
                        Next
                    Next


                    'Create big image
                    Dim objTitlePalette
                    ' The 16-entry palette is read directly after the five tilemaps, so it must
                    ' follow them in the block.
                    objTitlePalette = LoadSaturnPalette(objDataFile, 16, 1)
                    objOneImage = New Image
                    ' The image is 512 by 224 pixels: 64 by 28 tiles of 8 pixels each. One image
                    ' is reused for all five maps, so each pass paints over the last one before it
                    ' is exported.
                    objOneImage.SetProperties(512, 4 * 8 * 7, 4)

                    For j = 0 To 4
                        For jj = 0 To 28 - 1
                            For ii = 0 To 64 - 1
                                ' ((jj*64)+ii)*2+3 takes the second word of pair (jj*64+ii)+1, so
                                ' the tiles start one pair into the map. The largest index,
                                ' (1791*2)+3 = 3585, is the last column. The word keeps its low 15
                                ' bits and has 4608 subtracted. For example, 37428 (9234 hex)
                                ' becomes 4660 - 4608 = tile 52. A result outside 0 to 5248 fails
                                ' the array access.
                                intTemp = (arrTitleScreenTilemaps(j, ((jj * 64) + ii) * 2 + 3) And 32767) - 4608
                                objOneImage.PutImage((8 * ii), 8 * jj, arrTitleCGTiles(intTemp), False, False)
                            Next
                        Next
                        ' Title images go to their own "-TITLE.CG - Decoded" folder, not the
                        ' block's usual folder.
                        If objFileSystemObject.FolderExists(pstrOutputFolder & pstrFileName & "-TITLE.CG - Decoded") = False Then objFileSystemObject.CreateFolder(pstrOutputFolder & pstrFileName & "-TITLE.CG - Decoded")
                        ' The files are named Item0.bmp to Item4.bmp, one per tilemap, all drawn
                        ' with the same 16-color palette.
                        objOneImage.ExportToBMP(pstrOutputFolder & pstrFileName & "-TITLE.CG - Decoded\Item" & j & ".bmp", objTitlePalette)

                    Next


                Case "PALT"

                    'Load palette data
                    objPalette = LoadSaturnPalette(objDataFile, 256, 1)

                    'The palette image itself, when shown, would appear like this:
                    objOneImage = New Image
                    ' The swatch is a 16x16 image at 8 bits per pixel. Pixel (j, k) gets palette
                    ' entry 16*j+k, so column j shows entries 16*j to 16*j+15 from top to bottom.
                    ' For example, pixel (2, 5) shows entry 37.
                    objOneImage.SetProperties(16, 16, 8)
                    For j = 0 To 15
                        For k = 0 To 15
                            objOneImage.SetPixel(j, k, (16 * j) + k)
                        Next
                    Next
                    ' The file name carries the block index. objPalette is shared with the FONT
                    ' case, which replaces it with its own 4-entry palette.
                    objOneImage.ExportToBMP(pstrOutputFolder & pstrFileName & " - Decoded\PALT" & i & ".bmp", objPalette)


                Case "FONT"
                    Dim intRowOffset
                    Dim intWidth, intMakeUp
                    Dim intNumberOfCharacters, intBytesPerRow
                    Dim intNewWidth, intNewHeight

                    'Header
                    objDataFile.Read(12)
                    ' FONT header: 12 skipped bytes, then the glyph count, glyph width, glyph
                    ' height and one ignored word, followed by a 4-color palette.
                    intNumberOfCharacters = ReadWordOfData()
                    intNewWidth = ReadWordOfData()
                    intNewHeight = ReadWordOfData()
                    ReadWordOfData()

                    'Load palette data
                    objPalette = LoadSaturnPalette(objDataFile, 4, 1)

                    ' Pixels are 2 bits each, 4 to a byte, and each row is rounded up to whole
                    ' bytes. For example, a width of 10 gives 10\4 + 1 = 3 bytes per row, and a
                    ' width of 8 gives 2.
                    If intNewWidth Mod 4 <> 0 Then
                        intBytesPerRow = ((intNewWidth \ 4) + 1)
                    Else
                        intBytesPerRow = (intNewWidth \ 4)
                    End If

                    objOneImage = New Image
                    ' All glyphs are stacked vertically in one strip, glyph j taking rows
                    ' intNewHeight*j onward.
                    objOneImage.SetProperties(intNewWidth, intNumberOfCharacters * intNewHeight, 4)

                    For j = 0 To (objOneImage.Height - 1)
                        pixel8X8 = 0
                        For k = 0 To intBytesPerRow - 1
                            ' The row's bytes are joined big-endian into a single number, first
                            ' byte most significant.
                            pixel8X8 = (pixel8X8 * 256) + ReadByteOfData()
                        Next
                        For k = 0 To intNewWidth - 1
                            ' Pixel k takes the 2 bits that sit 8*bytes-2-2k bits up from the
                            ' bottom, so pixel 0 uses the top two bits, and the value is inverted
                            ' as 3 minus the bits. For example, with 3 bytes per row, pixel 0
                            ' shifts by 22 and pixel 9 by 4, and raw bits 01 become color 2.
                            objOneImage.SetPixel(k, j, 3 - ((pixel8X8 \ 2 ^ (((8 * intBytesPerRow) - 2) - (2 * k))) And 3))
                        Next
                    Next

                    objOneImage.ExportToBMP(pstrOutputFolder & pstrFileName & " - Decoded\FONT" & i & ".bmp", objPalette)

                    ' A single glyph-sized image is reused for every glyph. Each pass overwrites
                    ' all of its pixels before export.
                    objOneSubImage = New Image
                    objOneSubImage.SetProperties(intNewWidth, intNewHeight, 4)

                    For j = 0 To intNumberOfCharacters - 1
                        For jj = 0 To (intNewHeight - 1)
                            For ii = 0 To (intNewWidth - 1)
                                objOneSubImage.SetPixel(ii, jj, objOneImage.GetPixel(ii, (intNewHeight * j) + jj))
                            Next
                        Next

                        ' Glyph files are named FONT<block>-NNN.bmp with a 3-digit zero-padded
                        ' index, the same padding the spell and champion pages use in their image
                        ' links.
                        objOneSubImage.ExportToBMP(pstrOutputFolder & pstrFileName & " - Decoded\FONT" & i & "-" & Pad(j, 3, "0") & ".bmp", objPalette)
                    Next


                Case "SPLL"

                    ' 25 (&H19) spell records of 28 bytes each are stored in the module-level
                    ' arrSPLLSpellDescriptors. Byte 27 of each record is read but never written
                    ' out.
                    For ii = 0 To (&H19 - 1)
                        For j = 0 To 28 - 1
                            arrSPLLSpellDescriptors(ii, j) = ReadByteOfData()
                        Next
                    Next

                    fItem = objFileSystemObject.OpenTextFile(pstrOutputFolder & pstrFileName & " - Decoded\SPLL" & i & " (Spell descriptors).htm", Scripting.IOMode.ForWriting, True)
                    ' The HTML page declares UTF-8 so the characters looked up from
                    ' arrFont256S2DUTF8Chars display correctly. Each row writes the 13 cells the
                    ' header names.
                    fItem.WriteLine("<html><head>" & vbNewLine & "<meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8"" /></head><body><h1>Spell descriptors</h1>")
                    fItem.WriteLine("<table>" & vbNewLine & "<tr><th>Index</th><th>Symbols (images)</th><th>Symbols (text)</th><th>Unknown1?</th><th>Improved skill</th><th>Duration?</th><th>Unknown2?</th><th>Unknown3?</th><th>Unknown4?</th><th>Unknown5?</th><th>Unknown6?</th><th>Spell name (Images)</th><th>Spell name (Text)</th></tr>")
                    For ii = 0 To (&H19 - 1)
                        fItem.WriteLine("<tr><td>" & ii & "</td>")

                        'item symbols
                        fItem.Write("<td>")
                        For j = 0 To 3
                            ' Bytes 0 to 3 are glyph codes. Each becomes a link to a zero-padded
                            ' glyph bitmap in a sibling "FONT256.S2D - Decoded" folder.
                            fItem.Write("<img src=""../FONT256.S2D - Decoded/FONT256S2D-" & Pad(arrSPLLSpellDescriptors(ii, j), 3, "0") & ".bmp"" />")
                        Next
                        fItem.WriteLine("</td>")

                        'item symbols (text)
                        fItem.Write("<td>")
                        For j = 0 To 3
                            ' The same codes index arrFont256S2DUTF8Chars, which must already be
                            ' filled with entries at least up to the largest code that appears.
                            fItem.Write(arrFont256S2DUTF8Chars(arrSPLLSpellDescriptors(ii, j)))
                        Next
                        fItem.WriteLine("</td>")

                        ' Bytes 4 to 11 are written as plain numbers, one cell each.
                        For j = 4 To 11
                            fItem.Write("<td>")
                            fItem.Write(arrSPLLSpellDescriptors(ii, j))
                            fItem.Write("</td>")
                        Next

                        fItem.Write("<td>")
                        ' Bytes 12 to 26 hold the spell name as glyph codes. They are shown first
                        ' as images, then as text.
                        For j = 12 To 26
                            fItem.Write("<img src=""../FONT256.S2D - Decoded/FONT256S2D-" & Pad(arrSPLLSpellDescriptors(ii, j), 3, "0") & ".bmp"" />")
                        Next
                        fItem.WriteLine("</td>")

                        fItem.Write("<td>")
                        For j = 12 To 26
                            fItem.Write(arrFont256S2DUTF8Chars(arrSPLLSpellDescriptors(ii, j)))
                        Next
                        fItem.WriteLine("</td>")
                    Next
                    fItem.WriteLine("</table>")

                    fItem.Close()


                Case "PLRD"
                    Dim l

                    ' 20 champion records (0 to &H13) of 64 bytes each: 6 bytes, 3 words, 12 bytes
                    ' and 20 words, stored in columns 0 to 40. Nothing is written out here. The
                    ' TABL case below prints these values, so this block must be decoded before
                    ' that one.
                    For intIndex = 0 To &H13
                        For j = 0 To 5
                            arrPLRDChampionDescriptors(intIndex, j) = ReadByteOfData()
                        Next
                        For j = 6 To 8
                            arrPLRDChampionDescriptors(intIndex, j) = ReadWordOfData()
                        Next
                        For j = 9 To 20
                            arrPLRDChampionDescriptors(intIndex, j) = ReadByteOfData()
                        Next
                        For j = 21 To 40
                            arrPLRDChampionDescriptors(intIndex, j) = ReadWordOfData()
                        Next
                    Next


                Case "TABL"
                    'Font table with characters used in the game itself
                    For j = 0 To &HD7
                        arrTABLData(j) = Pad(Hex(ReadByteOfData()), 2, "0")
                        If arrTABLData(j) = "00" Then arrTABLData(j) = Pad(Hex(ReadByteOfData()), 2, "0") Else arrTABLData(j) = arrTABLData(j) & Pad(Hex(ReadByteOfData()), 2, "0")
                    Next

                    ' Although this is the TABL case, it writes the champion page, and the file
                    ' name uses this block's index.
                    fItem = objFileSystemObject.OpenTextFile(pstrOutputFolder & pstrFileName & " - Decoded\PLRD" & i & " (Champion descriptors).htm", Scripting.IOMode.ForWriting, True)
                    fItem.WriteLine("<html><head>" & vbNewLine & "<meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8"" /></head><body><h1>Champion descriptors</h1>")
                    fItem.WriteLine("<table>" & vbNewLine & "<tr><th>Index</th><th>Champion Name (images)</th><th>Champion Name (text)</th><th>Health</th><th>Stamina</th><th>Mana</th><th>Luck</th><th>Strength</th><th>Dexterity</th><th>Wisdom</th><th>Vitality</th><th>Anti-Magic</th><th>Anti-Fire</th><th>Fighter level</th><th>Ninja level</th><th>Priest level</th><th>Wizard level</th><th>Genre</th><th>Item in left hand</th><th>Item in right hand</th><th>Item in head</th><th>Item in torso</th><th>Item in legs</th><th>Item in feet</th><th>Item in neck</th><th>Item in backpack 1</th><th>Item in backpack 2</th><th>Item in backpack 3</th></tr>")

                    For intIndex = 0 To &H13
                        fItem.WriteLine("<tr><td>" & intIndex & "</td>")

                        'NAmes
                        fItem.Write("<td>")
                        For j = 0 To 5
                            ' Columns 0 to 5 hold name codes. Each goes through arrTABLData to get
                            ' a key for the character dictionaries. Reading a missing key from a
                            ' Scripting.Dictionary adds that key with an empty item, and an empty
                            ' item prints nothing.
                            fItem.Write(objCharactersDictionaryHTML(arrTABLData(arrPLRDChampionDescriptors(intIndex, j))))
                        Next
                        fItem.WriteLine("<br>")
                        For j = 0 To 5
                            fItem.Write("<img src=""../FONT256.S2D - Decoded/FONT256S2D-" & Pad(arrPLRDChampionDescriptors(intIndex, j), 3, "0") & ".bmp"" />")
                        Next
                        fItem.WriteLine("</td>")
                        fItem.Write("<td>")
                        For j = 0 To 5
                            fItem.Write(objCharactersDictionary(arrTABLData(arrPLRDChampionDescriptors(intIndex, j))))
                        Next
                        fItem.WriteLine("</td>")
                        'stats
                        For j = 6 To 15
                            fItem.Write("<td>" & arrPLRDChampionDescriptors(intIndex, j) & "</td>")
                        Next
                        'Levels
                        Dim aLevelNames() As String
                        aLevelNames = New String() {"-", "Neophyte", "Novice", "Apprentice", "Journeyman", "Craftsman", "Artisan", "Adept", "Expert", "<Lo> Master", "<Um> Master", "<On> Master", "<Ee> Master", "<Pal> Master", "<Mon> Master", "Archmaster"}
                        ' Columns 16 to 19 are the four class levels. Each value indexes the 16
                        ' level names, so only 0 to 15 can be shown.
                        For j = 16 To 19
                            fItem.Write("<td>")
                            fItem.Write(arrPLRDChampionDescriptors(intIndex, j) & " " & aLevelNames(arrPLRDChampionDescriptors(intIndex, j)))
                            fItem.Write("</td>")
                        Next

                        ' Column 20 writes a cell only for 0, 1 or 2. Any other value leaves the
                        ' cell out, which shifts the item cells one column to the left.
                        Select Case arrPLRDChampionDescriptors(intIndex, 20)
                            Case 0 : fItem.WriteLine("<td>Male</td>")
                            Case 1 : fItem.WriteLine("<td>Female</td>")
                            Case 2 : fItem.WriteLine("<td>Animal</td>")
                        End Select
                        'Items
                        For j = 21 To 39 Step 2
                            If arrPLRDChampionDescriptors(intIndex, j) = &HFFFF Then
                                fItem.Write("<td>-</td>")
                            Else
                                fItem.Write("<td>" & arrPLRDChampionDescriptors(intIndex, j) & "</td>")
                            End If
                        Next
                        fItem.WriteLine("</tr>")
                    Next

                    fItem.WriteLine("</table>")
                    fItem.Close()

                Case "TEXT"
                    Dim o, p
                    Dim strResult As String
                    Dim colMatches
                    Dim arrDecodedTextData()

                    fItem = objFileSystemObject.OpenTextFile(pstrOutputFolder & pstrFileName & " - Decoded\TEXT" & i & ".htm", Scripting.IOMode.ForWriting, True)
                    fItem.Write("<html><head>" & vbNewLine & "<meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8"" /></head><body><h1>")
                    ' Only block indices 3 to 7 get a heading text. Any other index leaves the h1
                    ' element open.
                    Select Case i
                        Case 3 : fItem.WriteLine("Strings for item names, descriptions, actions L1, L2 and L3</h1>")
                        Case 4 : fItem.WriteLine("Strings for menu options</h1>")
                        Case 5 : fItem.WriteLine("Strings for dungeon texts (wall inscriptions, character speech)</h1>")
                        Case 6 : fItem.WriteLine("Unknown Strings</h1>")
                        Case 7 : fItem.WriteLine("Strings for technical messages</h1>")
                    End Select

                    ' TEXT layout after the 8-byte block header: a word with the string count,
                    ' that many word offsets, then the text bytes.
                    intNumberOfStrings = ReadWordOfData()
                    objDumpFile.WriteLine("")
                    objDumpFile.WriteLine("**************************************")
                    objDumpFile.WriteLine("intNumberOfStrings: " & intNumberOfStrings)
                    ReDim arrStringStartOffset(intNumberOfStrings - 1)
                    For j = 0 To intNumberOfStrings - 1
                        arrStringStartOffset(j) = ReadWordOfData()
                    Next
                    ' The text size is the distance to the next block's offset minus the block
                    ' header (8), the count word (2) and the offset table (2 per string). For
                    ' example, offsets 1000 and 1500 with 10 strings give 500 - 8 - 2 - 20 = 470
                    ' bytes. This relies on table entry i+1, which exists because the table holds
                    ' count+1 entries.
                    intTextDataSize = intBlockOffset(i + 1) - intBlockOffset(i) - (2 * 4) - 2 - (2 * intNumberOfStrings)
                    objDumpFile.WriteLine("intTextDataSize: " & intTextDataSize)
                    ReDim arrTextData(intTextDataSize - 1)
                    For j = 0 To intTextDataSize - 1
                        arrTextData(j) = ReadByteOfData()
                    Next

                    ' The slot is chosen by block index minus 3, so TEXT blocks are expected at
                    ' index 3 or above.
                    arrCurrentStringArray = arrStrings(i - 3)

                    For j = 0 To intNumberOfStrings - 1
                        objDumpFile.WriteLine("")
                        objDumpFile.WriteLine("")
                        ' Offsets count from the count word, so the count word and the offset
                        ' table are subtracted to index into arrTextData. For example, 10 strings
                        ' and an offset of 22 give k = 0, the first text byte.
                        k = arrStringStartOffset(j) - 2 - (2 * intNumberOfStrings)

                        strNextChar = ""

                        arrCurrentStringArray(j) = ""
                        blnEndOfString = False
                        ' strNextChar holds the hex digits of the token being built. Each pass
                        ' first looks at the pending token, then uses byte k, so a token ends
                        ' either by taking byte k, or by being emitted while byte k starts the
                        ' next token.
                        While Not blnEndOfString
                            ' Lead bytes E0 to E4 form 2-byte codes. The following byte is joined
                            ' and emitted in the same pass. For example, E1 23 gives "E123".
                            If strNextChar = "E0" Or strNextChar = "E1" Or strNextChar = "E2" Or strNextChar = "E3" Or strNextChar = "E4" Then
                                strNextChar = strNextChar & Pad(Hex(arrTextData(k)), 2, "0")
                                objDumpFile.WriteLine(strNextChar)
                                arrCurrentStringArray(j) = arrCurrentStringArray(j) & strNextChar & "|"
                                ' Each emitted token is tallied in objCharactersFoundInTexts for
                                ' the report written at the end of the block.
                                AddInDictionaryAndCount(objCharactersFoundInTexts, strNextChar)
                                strNextChar = ""
                            ElseIf strNextChar = "03" Then
                                strNextChar = strNextChar & Pad(Hex(arrTextData(k)), 2, "0")
                            ElseIf Left(strNextChar, 4) = "0306" Then
                                If Len(strNextChar) < 12 Then
                                    strNextChar = strNextChar & Pad(Hex(arrTextData(k)), 2, "0")
                                Else
                                    objDumpFile.WriteLine(strNextChar)
                                    arrCurrentStringArray(j) = arrCurrentStringArray(j) & strNextChar & "|"
                                    AddInDictionaryAndCount(objCharactersFoundInTexts, strNextChar)
                                    strNextChar = Pad(Hex(arrTextData(k)), 2, "0")
                                End If
                            ElseIf Left(strNextChar, 4) = "0308" Then
                                If Len(strNextChar) < 8 Then
                                    strNextChar = strNextChar & Pad(Hex(arrTextData(k)), 2, "0")
                                Else
                                    objDumpFile.WriteLine(strNextChar)
                                    arrCurrentStringArray(j) = arrCurrentStringArray(j) & strNextChar & "|"
                                    AddInDictionaryAndCount(objCharactersFoundInTexts, strNextChar)
                                    strNextChar = Pad(Hex(arrTextData(k)), 2, "0")
                                End If
                            ElseIf Left(strNextChar, 4) = "0309" Then
                                If Len(strNextChar) < 20 Then
                                    strNextChar = strNextChar & Pad(Hex(arrTextData(k)), 2, "0")
                                Else
                                    objDumpFile.WriteLine(strNextChar)
                                    arrCurrentStringArray(j) = arrCurrentStringArray(j) & strNextChar & "|"
                                    AddInDictionaryAndCount(objCharactersFoundInTexts, strNextChar)
                                    strNextChar = Pad(Hex(arrTextData(k)), 2, "0")
                                End If
                            ElseIf strNextChar = "0303" Then
                                objDumpFile.WriteLine(strNextChar)
                                arrCurrentStringArray(j) = arrCurrentStringArray(j) & strNextChar & "|"
                                AddInDictionaryAndCount(objCharactersFoundInTexts, strNextChar)
                                strNextChar = ""
                                strNextChar = Pad(Hex(arrTextData(k)), 2, "0")
                            ElseIf strNextChar = "0300" Then
                                strNextChar = strNextChar & Pad(Hex(arrTextData(k)), 2, "0")
                                objDumpFile.WriteLine(strNextChar)
                                arrCurrentStringArray(j) = arrCurrentStringArray(j) & strNextChar & "|"
                                AddInDictionaryAndCount(objCharactersFoundInTexts, strNextChar)
                                strNextChar = ""
                            ElseIf strNextChar = "00" Then
                                blnEndOfString = True
                            ElseIf strNextChar = "" Then
                                strNextChar = Pad(Hex(arrTextData(k)), 2, "0")
                            Else
                                objDumpFile.WriteLine(strNextChar)
                                arrCurrentStringArray(j) = arrCurrentStringArray(j) & strNextChar & "|"
                                AddInDictionaryAndCount(objCharactersFoundInTexts, strNextChar)
                                strNextChar = ""
                                strNextChar = Pad(Hex(arrTextData(k)), 2, "0")
                            End If
                            k = k + 1
                        End While
                        ' The terminator is never emitted by the loop, so "00" is added here.
                        ' Split then always ends with a "00" element. An empty string becomes just
                        ' "00".
                        arrCurrentStringArray(j) = arrCurrentStringArray(j) & "00"

                        objDumpFile.WriteLine("Full string: " & arrCurrentStringArray(j))
                        fItem.WriteLine("<h3>String " & j & "</h3>")

                        arrOneStringHexCodes = Split(arrCurrentStringArray(j), "|")
                        fItem.Write("<p>")

                        'First routine, look up characters/codes of each full String
                        For k = 0 To UBound(arrOneStringHexCodes)
                            ' Codes found in the HTML dictionary print their entry. Missing 0306
                            ' and 0309 codes are decoded from 4-digit hex fields. For example,
                            ' 0309000A0014012C00C8 prints X1=10, Y1=20, X2=300, Y2=200. Any other
                            ' missing code prints in brackets.
                            If objCharactersDictionaryHTML.Exists(arrOneStringHexCodes(k)) Then
                                fItem.Write(objCharactersDictionaryHTML(arrOneStringHexCodes(k)))
                            Else
                                If Left(arrOneStringHexCodes(k), 4) = "0306" Then
                                    fItem.Write("{Move Cursor To X=" & CLng("&H" & Mid(arrOneStringHexCodes(k), 5, 4)) & ", Y=" & CLng("&H" & Mid(arrOneStringHexCodes(k), 9, 4)) & "}")
                                ElseIf Left(arrOneStringHexCodes(k), 4) = "0309" Then
                                    fItem.Write("{Set Box X1=" & CLng("&H" & Mid(arrOneStringHexCodes(k), 5, 4)) & ", Y1=" & CLng("&H" & Mid(arrOneStringHexCodes(k), 9, 4)) & ", X2=" & CLng("&H" & Mid(arrOneStringHexCodes(k), 13, 4)) & ", Y2=" & CLng("&H" & Mid(arrOneStringHexCodes(k), 17, 4)) & "}")
                                Else
                                    fItem.Write("[" & arrOneStringHexCodes(k) & "]")
                                End If
                            End If
                        Next
                        fItem.WriteLine("</p>")
                        fItem.Write("<p>")
                        ' The second paragraph repeats the same pass with the plain-text
                        ' dictionary.
                        For k = 0 To UBound(arrOneStringHexCodes)
                            If objCharactersDictionary.Exists(arrOneStringHexCodes(k)) Then
                                fItem.Write(objCharactersDictionary(arrOneStringHexCodes(k)))
                            Else
                                If Left(arrOneStringHexCodes(k), 4) = "0306" Then
                                    fItem.Write("{Move Cursor To X=" & CLng("&H" & Mid(arrOneStringHexCodes(k), 5, 4)) & ", Y=" & CLng("&H" & Mid(arrOneStringHexCodes(k), 9, 4)) & "}")
                                ElseIf Left(arrOneStringHexCodes(k), 4) = "0309" Then
                                    fItem.Write("{Set Box X1=" & CLng("&H" & Mid(arrOneStringHexCodes(k), 5, 4)) & ", Y1=" & CLng("&H" & Mid(arrOneStringHexCodes(k), 9, 4)) & ", X2=" & CLng("&H" & Mid(arrOneStringHexCodes(k), 13, 4)) & ", Y2=" & CLng("&H" & Mid(arrOneStringHexCodes(k), 17, 4)) & "}")
                                Else
                                    fItem.Write("[" & arrOneStringHexCodes(k) & "]")
                                End If
                            End If

                        Next
                        fItem.WriteLine("</p>")
                    Next

                    fItem.WriteLine("</body></html>")
                    fItem.Close()
                    ' Nothing in this method clears objCharactersFoundInTexts, so each TEXT
                    ' block's report also includes the counts from the TEXT blocks decoded before
                    ' it.
                    objDumpFile.WriteLine("Report of all characters used:")
                    For Each objItem In objCharactersFoundInTexts
                        objDumpFile.WriteLine(objItem & vbTab & objCharactersFoundInTexts.Item(objItem))
                    Next

                Case "DGT2", "TITL", "CNFD"

                    ' DecodePP receives the next two characters of the stream and a .bmp path
                    ' built from the block index, ID and size.
                    DecodePP(objDataFile.Read(2), pstrOutputFolder & pstrFileName & " - Decoded\Item " & i & "-" & _
                        strBlockID(i) & " " & intBlockFileSize(i) & ".bmp")

                    ' A trailing word is read after DecodePP returns and is only logged.
                    intUnknown = ReadWordOfData()
                    objDumpFile.WriteLine("UnusedTrailingWord:" & intUnknown)


                Case Else
                    ' Unknown blocks are copied raw. Their length is the gap to the next table
                    ' offset minus the 8 header bytes; for example, offsets 2000 and 2600 give 592
                    ' bytes. The last decoded block measures to intFileSize instead.
                    If i <> (intNumberOfParts - 1) Then
                        fItem = objFileSystemObject.OpenTextFile(pstrOutputFolder & pstrFileName & " - Decoded\Item " & i & "-" & strBlockID(i) & " " & intBlockFileSize(i) & ".bin", Scripting.IOMode.ForWriting, True)
                        fItem.Write(objDataFile.Read(intBlockOffset(i + 1) - intBlockOffset(i) - 8))
                        fItem.Close()
                    Else
                        fItem = objFileSystemObject.OpenTextFile(pstrOutputFolder & pstrFileName & " - Decoded\Item " & i & "-" & strBlockID(i) & " " & intBlockFileSize(i) & ".bin", Scripting.IOMode.ForWriting, True)
                        fItem.Write(objDataFile.Read(intFileSize - intBlockOffset(i) - 8))
                        fItem.Close()

                    End If
            End Select



        Next
        ' Both files stay open for the whole loop and are closed only here, so an error part-way
        ' through leaves them open.
        objDataFile.Close()
        objDumpFile.Close()
    End Sub


End Module
