' Decodes a MENU.BPK block into bitmaps plus a text dump. It reads the header and offset table
' through the shared objDataFile, works out each entry's byte size from neighbouring offsets, then
' decodes the entries in order. Entry 0 is a raw 4x50 image that is exported straight away with a
' fixed palette. Each later entry is PRS3-decompressed into pixel indices and held in arrImages
' until the palette stored after all the entries has been read. Because of this, reads must follow
' file order exactly, and every header field and per-entry summary goes to the dump file as it is
' read.
Partial Module Module1

    'MENU.BPK contains an array of image structures and other data
    Public Sub DecodeMENUBPK(ByVal pstrFolder, ByVal pstrFileName, ByVal pstrOutputFolder)
        Dim lngItem
        Dim lngRow, lngColumn, lngIndex
        Dim lngImageListCount
        Dim lngSumOfDataSizes
        Dim lngItem1Size

        Console.WriteLine(pstrFileName)

        'open the file
        objDataFile = objFileSystemObject.OpenTextFile(pstrFolder & "\" & pstrFileName, Scripting.IOMode.ForReading, False)
        ' Output goes to a sibling folder named after the input file; it is created only if
        ' missing, so re-running overwrites earlier output.
        If objFileSystemObject.FolderExists(pstrOutputFolder & pstrFileName & " - Decoded") = False Then
            objFileSystemObject.CreateFolder(pstrOutputFolder & pstrFileName & " - Decoded")
        End If

        objDumpFile = objFileSystemObject.OpenTextFile(pstrOutputFolder & pstrFileName & " - Decoded\zzzz Dump.txt", Scripting.IOMode.ForWriting, True)

        objDumpFile.WriteLine("Block signature: " & objDataFile.Read(4))

        objDumpFile.WriteLine("Block size (file size): " & ReadDWordOfData())

        objDumpFile.WriteLine("Block attributes: " & ReadDWordOfData())

        objDumpFile.WriteLine("Item1 signature: " & objDataFile.Read(4))
        ' Item1 size is kept because the last entry's size can only be derived from it.
        lngItem1Size = ReadDWordOfData()
        objDumpFile.WriteLine("Item1 size: " & lngItem1Size)

        lngImageListCount = ReadDWordOfData()
        objDumpFile.WriteLine("Number of entries in Item1: " & lngImageListCount)

        'read image data offsets
        Dim lngDataOffsets(lngImageListCount - 1)
        For lngItem = 0 To UBound(lngDataOffsets)
            lngDataOffsets(lngItem) = ReadDWordOfData()
        Next

        Dim lngDataSizes()

        'Read 0|1 - operates differently
        ReadDWordOfData()
        ' Each size is the gap to the next offset; for example, offsets 100, 250 and 400 give
        ' sizes 150 and 150. The last entry has no following offset.
        ReDim lngDataSizes(lngImageListCount - 1)
        lngSumOfDataSizes = 0

        For lngItem = 0 To UBound(lngDataSizes) - 1
            lngDataSizes(lngItem) = lngDataOffsets(lngItem + 1) - lngDataOffsets(lngItem)
            lngSumOfDataSizes += lngDataSizes(lngItem)
            objDumpFile.WriteLine(lngDataSizes(lngItem))
        Next

        ' With those example offsets, the last size is Item1 size minus 300, minus the fixed 668.
        lngDataSizes(UBound(lngDataSizes)) = (lngItem1Size - lngSumOfDataSizes) - 668
        objDumpFile.WriteLine(lngDataSizes(UBound(lngDataSizes)))

        'Loop through the data, creating each image
        Dim arrImages
        Dim objImage
        Dim objPal
        Dim lngWidth
        Dim lngHeight
        Dim lngDefinedDataSize

        arrImages = New Object(lngImageListCount - 1) {}

        For lngItem = 0 To lngImageListCount - 1
            ' Entry 0 is stored uncompressed and bypasses the offset-derived sizes entirely.
            If lngItem = 0 Then
                objImage = New Image
                objImage.SetProperties(4, 50, 8)
                objPal = New Palette
                objPal.SetProperties(256, 8)
                objPal.SetColor(0, 0, 0, 0, 0)
                objPal.SetColor(1, 215, 215, 215, 0)
                objPal.SetColor(3, 255, 255, 255, 0)

                ' The 8 bytes before entry 0's pixels are skipped unread.
                objDataFile.Read(8)

                'Read 4x50 data
                For j = 0 To 49
                    ' The 200 bytes are filled row by row, 4 pixels per row across 50 rows.
                    For k = 0 To 3
                        objImage.SetPixel(k, j, ReadByteOfData())
                    Next
                Next

                'Save object
                objImage.ExportToBMP(pstrOutputFolder & pstrFileName & " - Decoded\Item " & lngItem & ".bmp", objPal)
            Else
                objPal = New Palette
                objPal.SetProperties(256, 8)
                ' Width, height and the defined size take 8 bytes together, which is why the
                ' compressed buffer below is 8 bytes shorter than the entry. A size of 150 gives
                ' indices 0 to 141, that is 142 bytes.
                lngWidth = ReadWordOfData()
                lngHeight = ReadWordOfData()

                lngDefinedDataSize = ReadDWordOfData()

                'This is actually image starting point but difference in data seemed to be a multiplier... at least sometimes.
                Dim lngCompressedData(lngDataSizes(lngItem) - 9)


                Dim strDataOutput
                strDataOutput = ""
                For lngIndex = 0 To UBound(lngCompressedData)
                    lngCompressedData(lngIndex) = ReadByteOfData()
                    ' strDataOutput collects the bytes as characters.
                    strDataOutput = strDataOutput & ChrW(lngCompressedData(lngIndex))
                Next

                ' The summary indexes bytes 0 to 23, so each compressed entry needs at least 24
                ' bytes. Bytes 4 to 7 and the following groups are combined big-endian, so bytes
                ' 0,0,1,2 print as 258.
                objDumpFile.WriteLine("Image #" & lngItem & vbTab & lngDataSizes(lngItem) & vbTab & lngWidth & vbTab & lngHeight & vbTab & lngDefinedDataSize & vbTab & lngCompressedData(0) & " " & lngCompressedData(1) & " " & lngCompressedData(2) & " " & lngCompressedData(3) & vbTab & lngCompressedData(4) * 16777216.0 + lngCompressedData(5) * 65536.0 + lngCompressedData(6) * 256.0 + lngCompressedData(7) & vbTab & lngCompressedData(8) * 16777216.0 + lngCompressedData(9) * 65536.0 + lngCompressedData(10) * 256.0 + lngCompressedData(11) & vbTab & lngCompressedData(12) * 16777216.0 + lngCompressedData(13) * 65536.0 + lngCompressedData(14) * 256.0 + lngCompressedData(15) & vbTab & IntToBin(lngCompressedData(16), 8) & vbTab & IntToBin(lngCompressedData(17), 8) & vbTab & lngCompressedData(18) & vbTab & lngCompressedData(19) & vbTab & lngCompressedData(20) & vbTab & lngCompressedData(21) & vbTab & lngCompressedData(22) & vbTab & lngCompressedData(23))


                'convert striped data using PRS3
                Dim arrMapData()
                ReDim arrMapData(0)
                ' arrMapData starts with one element; DecodePRS3 is relied on to fill it with at
                ' least width times height values.
                DecodePRS3(lngCompressedData, arrMapData, objDumpFile)


                objImage = New Image
                objImage.SetProperties(lngWidth, lngHeight, 8)

                'load map data into the image
                lngIndex = 0

                ' Pixels are taken row-major, so with width 10 the pixel at column 3, row 2 reads
                ' arrMapData(23).
                For lngRow = 0 To objImage.Height - 1
                    For lngColumn = 0 To objImage.Width - 1
                        objImage.SetPixel(lngColumn, lngRow, arrMapData(lngIndex))

                        lngIndex = lngIndex + 1
                    Next
                Next

                ' Images are kept rather than exported here because their palette comes later in
                ' the file.
                arrImages(lngItem) = objImage

            End If
        Next

        'Read lower palette
        objDataFile.Read(12)

        Dim objPRS3Palette
        objPRS3Palette = LoadSaturnPalette(objDataFile, 256, 1)

        ' Starts at 1 because entry 0 was already exported with its own palette and its slot in
        ' arrImages is never filled.
        For lngItem = 1 To lngImageListCount - 1
            objImage = arrImages(lngItem)
            objImage.ExportToBMP(pstrOutputFolder & pstrFileName & " - Decoded\PRS3Item" & lngItem & ".bmp", objPRS3Palette)
        Next

        objDataFile.Close()
        objDumpFile.Close()
    End Sub
End Module
