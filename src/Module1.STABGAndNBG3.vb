' Decodes two binary graphics formats into BMP images in a per-file "<name> - Decoded" folder.
' Every value is read in sequence through the module-level objDataFile with the
' ReadByte/Word/DWordOfData helpers, so the order of reads in each routine is the file layout it
' expects. DecodeSTABGBIN reads a header, a zero-terminated list of tilemap offsets, a word table
' of tilemap dimensions and entries, a 256-colour palette and 791 8x8 tiles. It then assembles
' each tilemap from those tiles and logs each step to a dump text file. DecodeNBG3BIN reads 4-bit
' 8x8 tiles into one tall bitmap with a fixed palette.
Option Strict Off
Option Explicit On

Imports JalveTia.Scripting

Partial Module Module1

    ''' <summary>
    ''' Writes one BMP per tilemap offset, named "Item N.bmp", plus "zzzz Dump.txt" with the header
    ''' fields, offsets, sizes, dimensions and every tile entry.
    ''' </summary>
    Sub DecodeSTABGBIN(ByVal pstrFolder, ByVal pstrFileName, ByVal pstrOutputFolder)

        Dim intIndex1
        Dim intIndex3, intIndex4

        Dim lngTileNumber
        Dim lngHorizontalFlip, lngVerticalFlip

        Dim lngSpriteSheetOffset, lngSpriteSheetSize
        Dim lngTilesOffset, lngTilesSize, lngBlockOffset, intBlockCount
        Dim strBlockName
        Dim lngFileSize, lngTilemapOffset, intSpriteWidth, intSpriteHeight, objPalette

        Dim objTilemap

        System.Console.WriteLine(pstrFileName)

        'Open the data file and output files
        objDataFile = objFileSystemObject.OpenTextFile((pstrFolder & "\" & pstrFileName), Scripting.IOMode.ForReading, False)
        If objFileSystemObject.FolderExists(pstrOutputFolder & pstrFileName & " - Decoded") = False Then objFileSystemObject.CreateFolder(pstrOutputFolder & pstrFileName & " - Decoded")
        ' ForWriting with True creates the file, so an existing dump is replaced.
        objDumpFile = objFileSystemObject.OpenTextFile(pstrOutputFolder & pstrFileName & " - Decoded\zzzz Dump.txt", Scripting.IOMode.ForWriting, True)


        'Header
        strBlockName = objDataFile.Read(4)  'Block Name
        ' The header is the 4-character block name followed by seven DWORDs, 32 bytes in all, read
        ' in this order.
        lngFileSize = ReadDWordOfData()    'File Size
        lngSpriteSheetOffset = ReadDWordOfData()    'Sprite Sheet Offset

        lngSpriteSheetSize = ReadDWordOfData()  'Sprite Sheet Size

        lngTilesOffset = ReadDWordOfData()      'Tiles Offset
        lngTilesSize = ReadDWordOfData()        'Tiles Size

        lngBlockOffset = ReadDWordOfData()      'Offset of part 3
        intBlockCount = ReadDWordOfData()       'Block Count

        objDumpFile.WriteLine("BlockID: " & strBlockName & vbCrLf & _
                                "FileSize: " & lngFileSize & vbCrLf & _
                                "OffsetPart1: " & lngSpriteSheetOffset & vbCrLf & _
                                "SizePart1: " & lngSpriteSheetSize & vbCrLf & _
                                "OffsetPart2: " & lngTilesOffset & vbCrLf & _
                                "SizePart2: " & lngTilesSize & vbCrLf & _
                                "OffsetPart3: " & lngBlockOffset & vbCrLf & _
                                "SizePart3: " & intBlockCount & vbCrLf)

        Dim arrTilemapOffsets(0)

        'Tilemap Offsets
        lngTilemapOffset = -1
        intIndex1 = 0
        ' The offset starts at -1 so the loop runs at least once. A zero DWORD ends the list and
        ' is consumed, so the word reads below begin right after it.
        Do While lngTilemapOffset <> 0
            lngTilemapOffset = ReadDWordOfData()
            If lngTilemapOffset <> 0 Then
                ' The array grows by one slot per non-zero offset and keeps earlier entries. The
                ' loop exits straight after the zero, so the stored indices stay dense.
                ReDim Preserve arrTilemapOffsets(intIndex1)
                arrTilemapOffsets(intIndex1) = lngTilemapOffset
                objDumpFile.WriteLine("Tilemap Offset #" & intIndex1 & ": " & arrTilemapOffsets(intIndex1))
            End If

            intIndex1 = intIndex1 + 1
        Loop

        'Automatically calculate the size of the tilemaps
        Dim arrTilemapSizes(UBound(arrTilemapOffsets))
        ' Each size is the gap to the next offset, so offsets 48 and 60 give 12. The last size
        ' runs up to lngSpriteSheetSize.
        For intIndex1 = 0 To UBound(arrTilemapOffsets)
            If intIndex1 < UBound(arrTilemapOffsets) Then
                arrTilemapSizes(intIndex1) = arrTilemapOffsets(intIndex1 + 1) - arrTilemapOffsets(intIndex1)
            Else
                arrTilemapSizes(intIndex1) = lngSpriteSheetSize - arrTilemapOffsets(intIndex1)
            End If
            objDumpFile.WriteLine("Tilemap size #" & intIndex1 & " : " & arrTilemapSizes(intIndex1))
        Next

        'Tilemap dimensions
        Dim arrTilemapDimensions((lngSpriteSheetSize - 9 - (4 * UBound(arrTilemapOffsets))) / 2)
        Dim arrPaletteOffsets((intBlockCount * 2) - 1)
        ' Reads (lngSpriteSheetSize - 9 - 4 * UBound) / 2 plus one words, because the bound is
        ' inclusive. Every tilemap below indexes into this one table.
        For intIndex1 = 0 To (lngSpriteSheetSize - 9 - (4 * UBound(arrTilemapOffsets))) / 2
            arrTilemapDimensions(intIndex1) = ReadWordOfData()
        Next

        'Load the sprite sheet
        objPalette = LoadSaturnPalette(objDataFile, 256, 0)


        ' There are 791 tiles of 8x8 pixels at one byte per pixel, so 64 bytes per tile follow the
        ' palette.
        Dim arrSpriteSheet(790)
        For j = 0 To UBound(arrSpriteSheet)
            arrSpriteSheet(j) = New Image
            arrSpriteSheet(j).SetProperties(8, 8, 8)
            For intIndex3 = 0 To 7
                For intIndex4 = 0 To 7
                    ' Tiles fill row by row: the inner loop walks x, so each group of 8 bytes is
                    ' one row.
                    arrSpriteSheet(j).SetPixel(intIndex4, intIndex3, ReadByteOfData)
                Next
            Next
        Next


        'Extract all of the images from the tile sheet
        For intIndex1 = 0 To UBound(arrTilemapSizes)
            ' A tilemap offset becomes a word index by subtracting 48 and halving, so offset 52
            ' gives index 2. That word is the width in tiles and the next word is the height.
            intSpriteWidth = arrTilemapDimensions((arrTilemapOffsets( _
                    intIndex1) - 48) / 2)
            intSpriteHeight = arrTilemapDimensions(((arrTilemapOffsets( _
                    intIndex1) - 48) / 2) + 1)

            objDumpFile.WriteLine("Tilemap dimensions #" & intIndex1 & _
                                    ": " & intSpriteWidth & "x" & _
                                    intSpriteHeight)

            objTilemap = New Image
            ' The canvas is sized in pixels, eight per tile, at 8 bits per pixel to match the
            ' tiles.
            objTilemap.SetProperties(intSpriteWidth * 8, intSpriteHeight _
                * 8, 8)

            For j = 0 To intSpriteWidth - 1
                For k = 0 To intSpriteHeight - 1
                    ' Tile entries start two words after the width, in row-major order, so entry
                    ' k*width+j is column j of row k. The tile number drops bit 0 and keeps the
                    ' next 11 bits. For example, word 16390 gives 16390 \ 2 = 8195, And 2047 = 3,
                    ' and its flip test 16390 \ 16384 = 1.
                    lngTileNumber = ((arrTilemapDimensions(((arrTilemapOffsets( _
                        intIndex1) - 48) / 2) + 2 + (intSpriteWidth * _
                        k) + j)) \ 2) And 2047
                    ' Bit 14 of the same word is the horizontal flip; there is no vertical flip.
                    lngHorizontalFlip = (((arrTilemapDimensions(((arrTilemapOffsets( _
                            intIndex1) - 48) / 2) + 2 + (intSpriteWidth * _
                        k) + j)) \ 16384#) And 1)
                    lngVerticalFlip = 0

                    objDumpFile.WriteLine(lngTileNumber & vbTab & lngHorizontalFlip & _
                                            vbTab & lngVerticalFlip)

                    objTilemap.PutImage(j * 8, k * 8, arrSpriteSheet( _
                        lngTileNumber), lngHorizontalFlip, lngVerticalFlip)
                Next
            Next

            ' Each tilemap is exported with the palette loaded before the tiles.
            objTilemap.ExportToBMP(pstrOutputFolder & pstrFileName & " - Decoded\Item " & intIndex1 & ".bmp", objPalette)
        Next

        objDataFile.Close()
        objDumpFile.Close()

    End Sub

    ''' <summary>
    ''' Writes a single "&lt;name&gt;.bmp" in the decoded folder and no dump file.
    ''' </summary>
    Sub DecodeNBG3BIN(ByVal pstrFolder, ByVal pstrFileName, ByVal pstrOutputFolder)

        Dim intIndex1, intIndex2, intIndex3
        Dim lngValue1

        Dim objPalette
        Dim objBitmap

        System.Console.WriteLine(pstrFileName)

        objDataFile = objFileSystemObject.OpenTextFile((pstrFolder & "\" & pstrFileName), Scripting.IOMode.ForReading, False)
        If objFileSystemObject.FolderExists(pstrOutputFolder & pstrFileName & " - Decoded") = False Then objFileSystemObject.CreateFolder(pstrOutputFolder & pstrFileName & " - Decoded")


        'Load the palette
        objPalette = New Palette
        ' This is a 16-entry palette, and only entries 0, 3 and 6 are given colours here.
        objPalette.SetProperties(16, 5)
        objPalette.SetColor(0, 0, 0, 0, 0)
        objPalette.SetColor(3, 30, 31, 31, 0)
        objPalette.SetColor(6, 0, 1, 31, 0)

        'Load the sprite sheet
        objBitmap = New Image
        ' The bitmap is 8 pixels wide and 224 tiles tall (224 x 8 = 1792 rows) at 4 bits per
        ' pixel, so the tiles are stacked in one column.
        objBitmap.SetProperties(8, 1792, 4)
        ' Each tile is 8 rows of 4 bytes, which is 32 bytes, so 7168 bytes are read in all.
        For intIndex1 = 0 To 223
            For intIndex2 = 0 To 7
                For intIndex3 = 0 To 3
                    lngValue1 = ReadByteOfData()
                    ' Each byte holds two pixels with the high nibble on the left. Byte 58 gives
                    ' 58 \ 16 = 3, then 58 And 15 = 10.
                    objBitmap.SetPixel(2 * intIndex3, (8 * intIndex1) _
                        + intIndex2, (lngValue1 \ 16) And 15)
                    objBitmap.SetPixel(2 * intIndex3 + 1, (8 * intIndex1) _
                        + intIndex2, lngValue1 And 15)
                Next
            Next
        Next

        objBitmap.ExportToBMP(pstrOutputFolder & pstrFileName & " - Decoded\" & pstrFileName & ".bmp", objPalette)
        objDataFile.Close()

    End Sub

End Module
