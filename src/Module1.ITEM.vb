' Decodes one binary item file into a folder holding a tab-separated dump, a set of BMP images and
' a raw trailing block. The file is read strictly in order. Fixed-size skips are interleaved with
' the byte, word and dword reading helpers, which take no stream argument. Each section's position
' therefore depends on the exact amount consumed before it. Earlier tables drive later steps: the
' association table picks each inventory image's palette and names its file, and the floor
' definitions locate each floor image's pixels and colours.
Partial Module Module1

    Sub DecodeITEMIBS(pstrFolder, pstrFileName, pstrOutputFolder)
        Dim iC
        Dim iJ
        Dim iK
        Dim iPalIndex

        ' Holds 243 item records of 31 fields each. Fields 0–19 and 29–30 are bytes and fields
        ' 20–28 are words, giving 40 bytes per record and 9720 bytes for the whole table.
        Dim objItemDeclaration(242, 30)
        ' Holds one row per image slot: column 0 is the palette number and column 1 is the image
        ' index.
        Dim objAssociations(255, 1)
        Dim objImageIndexesDictionary As Scripting.Dictionary

        Dim objPalettes()

        Dim palCurrentPalette

        Dim objImage
        Dim objImageOnFloor

        Dim dwTemp

        ' Each floor definition is six words followed by two dwords, 20 bytes in total.
        Dim objImageOnFloorDefinition(,)
        Dim objImageOnFloorPalettes As Scripting.Dictionary
        Dim objImageOnFloorImages()

        Dim strTempDump
        Dim strCategory
        Dim iPartOne
        Dim iPartTwo

        Console.WriteLine(pstrFileName)

        objDataFile = objFileSystemObject.OpenTextFile(pstrFolder & "\" & pstrFileName, Scripting.IOMode.ForReading, False)

        If Not objFileSystemObject.FolderExists(pstrOutputFolder & pstrFileName & " - Decoded") Then objFileSystemObject.CreateFolder(pstrOutputFolder & pstrFileName & " - Decoded")

        objDumpFile = objFileSystemObject.OpenTextFile(pstrOutputFolder & pstrFileName & " - Decoded" & "\" & "zzzz Dump.txt", Scripting.IOMode.ForWriting, True)

        ' The 2048 characters returned here are discarded; the call only advances past the header.
        objDataFile.Read(2048)

        For iC = 0 To 242
            strTempDump = ""

            For iJ = 0 To 19
                objItemDeclaration(iC, iJ) = ReadByteOfData()
            Next iJ

            For iJ = 20 To 28
                objItemDeclaration(iC, iJ) = ReadWordOfData()
            Next iJ

            For iJ = 29 To 30
                objItemDeclaration(iC, iJ) = ReadByteOfData()
            Next iJ
        Next iC

        ' Skips 520 characters between the item table and the palettes.
        objDataFile.Read(520)

        ReDim objPalettes(7)

        For iC = 0 To 7
            ' Reads eight 16-colour palettes in sequence; they are indexed by the association
            ' table's palette numbers.
            objPalettes(iC) = LoadSaturnPalette(objDataFile, 16, 1)
        Next iC

        objDumpFile.WriteLine("Associations palette / item image index")
        objImageIndexesDictionary = New Scripting.Dictionary()

        For iC = 0 To 255
            objAssociations(iC, 0) = ReadByteOfData()
            objAssociations(iC, 1) = ReadByteOfData()
            ' Keyed by image index with the palette number as value; a palette byte of 255 adds no
            ' entry, and a later Add of the same image index replaces its palette number.
            If objAssociations(iC, 0) <> 255 Then objImageIndexesDictionary.Add(objAssociations(iC, 1), objAssociations(iC, 0))

            ' Every row is dumped, including rows whose palette byte is 255 and which were
            ' therefore left out of the dictionary.
            objDumpFile.WriteLine(objAssociations(iC, 0) & vbTab & objAssociations(iC, 1))
        Next iC

        objDumpFile.WriteLine("Item declarations")
        objDumpFile.WriteLine("Index" & vbTab & _
                              "Category" & vbTab & _
                              "Carry locations" & vbTab & _
                              "Byte3" & vbTab & _
                              "Byte4" & vbTab & _
                              "Byte5" & vbTab & _
                              "Byte6" & vbTab & _
                              "Byte7" & vbTab & _
                              "Weight" & vbTab & _
                              "Byte9" & vbTab & _
                              "Byte10" & vbTab & _
                              "Byte11" & vbTab & _
                              "Byte12" & vbTab & _
                              "Byte13" & vbTab & _
                              "Byte14" & vbTab & _
                              "Byte15" & vbTab & _
                              "Action 1 ID" & vbTab & _
                              "Action 2 ID" & vbTab & _
                              "Action 3 ID" & vbTab & _
                              "Byte19" & vbTab & _
                              "Image index for item in inventory" & vbTab & _
                              "Image index for item on floor" & vbTab & _
                              "String index for item name" & vbTab & _
                              "String index for item description" & vbTab & _
                              "String index for item action 1" & vbTab & _
                              "String index for item action 2" & vbTab & _
                              "String index for item action 3" & vbTab & _
                              "Always0" & vbTab & _
                              "Attribute" & vbTab & _
                              "Byte38" & vbTab & _
                              "Byte39")

        ' This is set only once, so an item whose category is not listed below keeps the previous
        ' item's label, or an empty one for the first item.
        strCategory = ""

        For iC = 0 To 242
            strTempDump = ""

            strTempDump = strTempDump & objItemDeclaration(iC, 0) & vbTab

            Select Case objItemDeclaration(iC, 1)
                Case 0
                    strCategory = "0 Weapon"
                Case 1
                    strCategory = "1 Clothe"
                Case 2
                    strCategory = "2 Food"
                Case 3
                    strCategory = "3 Potions"
                Case 4
                    strCategory = "4 Scrolls"
                Case 7
                    strCategory = "7 Misc"
            End Select

            strTempDump = strTempDump & strCategory & vbTab

            For iJ = 2 To 7
                strTempDump = strTempDump & objItemDeclaration(iC, iJ) & vbTab
            Next iJ

            ' "/" is floating division, so a stored weight of 25 prints as 2.5.
            strTempDump = strTempDump & objItemDeclaration(iC, 8) / 10 & vbTab

            For iJ = 9 To 19
                strTempDump = strTempDump & objItemDeclaration(iC, iJ) & vbTab
            Next iJ

            ' Field 20 is a row number into the association table rather than an image number. For
            ' example, if field 20 is 5 and association row 5 holds image 12, the column shows
            ' Image012.bmp. &HFFFF marks "no image".
            If objItemDeclaration(iC, 20) <> &HFFFF Then
                strTempDump = strTempDump & "Image" & Pad(objAssociations(objItemDeclaration(iC, 20), 1), 3, "0") & ".bmp" & vbTab
            Else
                strTempDump = strTempDump & "-" & vbTab
            End If

            ' Field 21 is used directly as the image file number.
            If objItemDeclaration(iC, 21) <> &HFFFF Then
                strTempDump = strTempDump & "Image" & Pad(objItemDeclaration(iC, 21), 3, "0") & ".bmp" & vbTab
            Else
                strTempDump = strTempDump & "-" & vbTab
            End If

            For iJ = 22 To 27
                strTempDump = strTempDump & objItemDeclaration(iC, iJ) & vbTab
            Next iJ

            ' Field 28 means something different for each category. For weapons, bits 4–7 and bits
            ' 0–3 are printed separately, so &H35 prints as "3 / 5".
            Select Case objItemDeclaration(iC, 1)
                Case 0
                    iPartOne = (objItemDeclaration(iC, 28) \ 16) And &HF
                    iPartTwo = objItemDeclaration(iC, 28) And &HF
                    strTempDump = strTempDump & "Weapon: " & iPartOne & " / " & iPartTwo & vbTab
                Case 1
                    strTempDump = strTempDump & "Clothe: " & objItemDeclaration(iC, 28) & vbTab
                Case 2
                    strTempDump = strTempDump & "Food value: " & objItemDeclaration(iC, 28) & vbTab
                Case 3, 4, 7
                    strTempDump = strTempDump & "-" & vbTab
            End Select

            For iJ = 29 To 30
                strTempDump = strTempDump & objItemDeclaration(iC, iJ) & vbTab
            Next iJ

            objDumpFile.WriteLine(strTempDump)
        Next iC

        ' One 16x16, 4-bit image object is reused for all 223 inventory images.
        objImage = New Image()
        objImage.SetProperties(16, 16, 4)

        ' Each inventory image is 16 rows of 8 bytes, which is 128 bytes. Each byte holds two
        ' pixels, high nibble first, so the 223 images take 28544 bytes.
        For iC = 0 To 222
            For iJ = 0 To 15
                For iK = 0 To 7
                    dwTemp = ReadByteOfData()

                    objImage.SetPixel(2 * iK, iJ, (dwTemp \ 16) And &HF) 'High nibble

                    objImage.SetPixel(2 * iK + 1, iJ, dwTemp And &HF) 'Low nibble
                Next iK
            Next iJ

            ' The dictionary maps image number iC to a palette number, which selects one of the
            ' eight loaded palettes.
            objImage.ExportToBMP(pstrOutputFolder & pstrFileName & " - Decoded\" & "Image" & Pad(iC, 3, "0") & ".bmp", objPalettes(objImageIndexesDictionary(iC)))
        Next iC

        ' Skips &H580, which is 1408 characters.
        objDataFile.Read(&H580)

        'Item on floor image definitions
        ReDim objImageOnFloorDefinition(110, 7)

        objImageOnFloorPalettes = New Scripting.Dictionary()

        objDumpFile.WriteLine("Item on floor image definitions")

        For iC = 0 To 109
            strTempDump = ""

            For iJ = 0 To 5
                objImageOnFloorDefinition(iC, iJ) = ReadWordOfData()
                strTempDump = strTempDump & objImageOnFloorDefinition(iC, iJ) & vbTab
            Next iJ

            For iJ = 6 To 7
                objImageOnFloorDefinition(iC, iJ) = ReadDWordOfData()
                strTempDump = strTempDump & objImageOnFloorDefinition(iC, iJ) & vbTab
            Next iJ

            ' Palettes are keyed by field 2. Records whose field 7 is 0 reuse the palette already
            ' stored for the same key, and a later nonzero field 7 for a key replaces it.
            If objImageOnFloorDefinition(iC, 7) <> 0 Then objImageOnFloorPalettes.Add(objImageOnFloorDefinition(iC, 2), objImageOnFloorDefinition(iC, 7))

            objDumpFile.WriteLine(strTempDump)
        Next iC

        objDumpFile.WriteLine("Number of color palettes for item on floor images: " & objImageOnFloorPalettes.Count())

        ' 51616 bytes that both palettes and pixels are addressed into through offsets stored in
        ' the floor definitions.
        ReDim objImageOnFloorImages(51615)

        For iC = 0 To 51615
            objImageOnFloorImages(iC) = ReadByteOfData()
        Next iC

        ' One palette object is refilled for every floor image before that image is exported.
        palCurrentPalette = New Palette()
        palCurrentPalette.SetProperties(16, 5)

        objImageOnFloor = New Image()

        ' Only the first 109 of the 110 definitions read are exported.
        For iC = 0 To 108
            'Prepare palette
            For iJ = 0 To 15
                ' 2200 equals the size of the definition table just read (110 × 20 bytes).
                ' Subtracting it lines up the stored offsets with the byte array that was read
                ' right after that table.
                iPalIndex = objImageOnFloorPalettes(objImageOnFloorDefinition(iC, 2))
                ' Each colour is a big-endian word, and bits 0–4, 5–9 and 10–14 are passed in that
                ' order. For example, &H7C1F gives 31, 0, 31.
                dwTemp = 256 * objImageOnFloorImages(iPalIndex - 2200 + 2 * iJ) + objImageOnFloorImages(iPalIndex - 2200 + 2 * iJ + 1)
                palCurrentPalette.SetColor(iJ, _
                                           dwTemp And &H1F, _
                                           (dwTemp \ 32) And &H1F, _
                                           (dwTemp \ 1024) And &H1F, _
                                           0)
            Next iJ

            ' Field 3 is the width and field 4 is the height; the pixels are 4-bit.
            objImageOnFloor.SetProperties(objImageOnFloorDefinition(iC, 3), objImageOnFloorDefinition(iC, 4), 4)

            For iJ = 0 To objImageOnFloorDefinition(iC, 4) - 1
                ' A row is width/2 bytes long, starting at field 6. With a width of 24, row 2,
                ' byte 3 is at field6 − 2200 + 27.
                For iK = 0 To objImageOnFloorDefinition(iC, 3) / 2 - 1
                    dwTemp = objImageOnFloorImages(objImageOnFloorDefinition(iC, 6) - 2200 + (iJ * (objImageOnFloorDefinition(iC, 3) / 2) + iK))

                    objImageOnFloor.SetPixel(2 * iK, iJ, (dwTemp \ 16) And &HF)

                    objImageOnFloor.SetPixel(2 * iK + 1, iJ, dwTemp And &HF)
                Next iK
            Next iJ

            ' Numbering starts at &HDF, which is 223, so the floor images follow Image000–Image222
            ' as Image223–Image331.
            objImageOnFloor.ExportToBMP(pstrOutputFolder & pstrFileName & " - Decoded\" & "Image" & Pad(iC + &HDF, 3, "0") & ".bmp", palCurrentPalette)
        Next iC

        ' Skips 1480 characters.
        objDataFile.Read(2 * 740)

        'Data is unknown, but we need to keep track of position in file, so we can get to the next section!

        fItem = objFileSystemObject.OpenTextFile(pstrOutputFolder & pstrFileName & " - Decoded" & "\" & "LastSection.bin", Scripting.IOMode.ForWriting, True)

        ' Copies the next 632 characters unchanged into LastSection.bin.
        fItem.Write(objDataFile.Read(632))

        fItem.Close()

        objDataFile.Close()

        objDumpFile.Close()
    End Sub

End Module
