' Turns a stream of tagged images into BMP files, and breaks text bytes into control-code groups
' while counting each group. DecodeRawPPpp opens the input, makes a "- Decoded" output folder and
' a dump file, then reads a two-character type tag before each image and passes it to DecodePP.
' DecodePP reads the dimensions, palette and pixels from the same open data file and writes one
' numbered BMP. DecodeCharacter handles one byte per call, taking it from arrTextData at index k
' and keeping a partly built code in strNextChar between calls. Finished codes are written to the
' dump file and counted through AddInDictionaryAndCount.
Partial Module Module1
    ''' <summary>
    ''' DecodePP uses j and k as its row and column counters, and DecodeCharacter reads arrTextData
    ''' at index k, so both share this state.
    ''' </summary>
    Private j, k As Object
    Private strNextChar As String
    Private arrTextData As String()
    ''' <summary>
    ''' Maps each flushed code to the number of times it was seen.
    ''' </summary>
    Private objCharactersFoundInTexts As Scripting.Dictionary

    Function DecodeCharacter(ByVal pstrString As Object) As Object
        DecodeCharacter = ""

        ' The returned label depends only on pstrString, while the state update below ignores it
        ' and reads arrTextData(k) in every branch.
        Select Case Left(CStr(pstrString), 2)
            Case "E0", "E1"
            Case "E2", "E3", "E4"
                ' Codes E200 to E4FF map to a FONT2 index counted from E200, so E21A gives 26
                ' before Pad widens it to three characters; E0 and E1 return "".
                DecodeCharacter = "FONT2-" & Pad(CLng("&H" & pstrString) - CLng("&HE200"), 3, "0")

            Case "03"
                'code:
                ' 0300 - Color marker - probably a control character for special colors within textual narrative
                ' 0303 - Probably a linebreak
                ' 0306 - Probably another actor speaks

                Select Case Left(CStr(pstrString), 4)
                    Case "0300" 'Special Character - color ?
                        DecodeCharacter = "Color: "
                    Case "0303"
                        DecodeCharacter = "<br />"
                    Case "0306"
                    Case "0308"
                    Case "0309"
                End Select
        End Select

        ' A lead byte E0 to E4 takes exactly one more byte, so E2 followed by 1A is flushed at
        ' once as E21A and the buffer empties.
        If strNextChar = "E0" Or strNextChar = "E1" Or strNextChar = "E2" Or strNextChar = "E3" Or strNextChar = "E4" Then
            strNextChar = strNextChar & Pad(Hex(arrTextData(CInt(k))), 2, "0")
            objDumpFile.WriteLine(strNextChar)
            AddInDictionaryAndCount(objCharactersFoundInTexts, strNextChar)
            strNextChar = ""
        ElseIf strNextChar = "03" Then
            ' 03 takes one more byte to form a four-character subcode such as 0306, which chooses
            ' the branch on the next call.
            strNextChar = strNextChar & Pad(Hex(arrTextData(CInt(k))), 2, "0")
        ElseIf Left(strNextChar, 4) = "0306" Then
            ' 0306 groups grow to 12 hex characters (six bytes). The call after that flushes the
            ' group and starts a new buffer with the current byte, so that byte is kept. 0308
            ' stops at 8 characters and 0309 at 20 in the same way.
            If Len(strNextChar) < 12 Then
                strNextChar = strNextChar & Pad(Hex(arrTextData(CInt(k))), 2, "0")
            Else
                objDumpFile.WriteLine(strNextChar)
                AddInDictionaryAndCount(objCharactersFoundInTexts, strNextChar)
                strNextChar = CStr(Pad(Hex(arrTextData(CInt(k))), 2, "0"))
            End If
        ElseIf Left(strNextChar, 4) = "0308" Then
            If Len(strNextChar) < 8 Then
                strNextChar = strNextChar & Pad(Hex(arrTextData(CInt(k))), 2, "0")
            Else
                objDumpFile.WriteLine(strNextChar)
                AddInDictionaryAndCount(objCharactersFoundInTexts, strNextChar)
                strNextChar = CStr(Pad(Hex(arrTextData(CInt(k))), 2, "0"))
            End If
        ElseIf Left(strNextChar, 4) = "0309" Then
            If Len(strNextChar) < 20 Then
                strNextChar = strNextChar & Pad(Hex(arrTextData(CInt(k))), 2, "0")
            Else
                objDumpFile.WriteLine(strNextChar)
                AddInDictionaryAndCount(objCharactersFoundInTexts, strNextChar)
                strNextChar = CStr(Pad(Hex(arrTextData(CInt(k))), 2, "0"))
            End If
        ElseIf strNextChar = "0303" Then
            ' 0303 has no operand, so the next byte flushes it and starts the next buffer.
            objDumpFile.WriteLine(strNextChar)
            AddInDictionaryAndCount(objCharactersFoundInTexts, strNextChar)
            strNextChar = ""
            strNextChar = CStr(Pad(Hex(arrTextData(CInt(k))), 2, "0"))
        ElseIf strNextChar = "0300" Then
            ' 0300 takes exactly one operand byte; 0300 followed by 05 is flushed as 030005.
            strNextChar = strNextChar & Pad(Hex(arrTextData(CInt(k))), 2, "0")
            objDumpFile.WriteLine(strNextChar)
            AddInDictionaryAndCount(objCharactersFoundInTexts, strNextChar)
            strNextChar = ""
        Else
            ' Any other byte is held alone until the next call, so that a lead byte such as 03 or
            ' E2 can gather the bytes after it; an ordinary held byte is flushed then.
            If strNextChar = "" Then
                strNextChar = CStr(Pad(Hex(arrTextData(CInt(k))), 2, "0"))
            Else
                objDumpFile.WriteLine(strNextChar)
                AddInDictionaryAndCount(objCharactersFoundInTexts, strNextChar)
                strNextChar = ""
                strNextChar = CStr(Pad(Hex(arrTextData(CInt(k))), 2, "0"))
            End If
        End If
    End Function

    ''' <summary>
    ''' A new key starts at 1 and each repeat adds one.
    ''' </summary>
    Sub AddInDictionaryAndCount(ByVal objDictionary As Object, ByVal varValue As Object)
        If Not objDictionary.Exists(varValue) Then
            objDictionary.Add(varValue, 1)
        Else
            objDictionary(varValue) = objDictionary(varValue) + 1
        End If
    End Sub

    Sub DecodeRawPPpp(ByVal pstrFolder As Object, ByVal pstrFileName As Object, ByVal pstrOutputFolder As Object)
        Dim i As Object
        Console.WriteLine(pstrFileName)
        objDataFile = objFileSystemObject.OpenTextFile(pstrFolder & "\" & pstrFileName, Scripting.IOMode.ForReading, False)

        ' pstrOutputFolder is joined to the file name with no separator, so it needs its own
        ' trailing backslash.
        If Not objFileSystemObject.FolderExists(pstrOutputFolder & pstrFileName & " - Decoded") Then
            objFileSystemObject.CreateFolder(pstrOutputFolder & pstrFileName & " - Decoded")
        End If

        ' The dump file is opened for writing with create set to True, so an earlier dump is
        ' replaced; DecodePP writes to it through the shared field.
        objDumpFile = objFileSystemObject.OpenTextFile(pstrOutputFolder & pstrFileName & " - Decoded\zzzz Dump.txt", Scripting.IOMode.ForWriting, True)

        i = 0
        ' The loop stops only at end of stream, so images must follow each other with nothing
        ' between them; i numbers them from Item 0.bmp.
        Do Until objDataFile.AtEndOfStream()
            DecodePP(objDataFile.Read(2), pstrOutputFolder & pstrFileName & " - Decoded\Item " & i & ".bmp")
            i = i + 1
        Loop
        objDataFile.Close()
        objDumpFile.Close()
    End Sub

    ''' <summary>
    ''' Reads one image body that follows its tag: width word, height word, palette, then pixel rows
    ''' top to bottom and left to right.
    ''' </summary>
    Sub DecodePP(ByVal pstrType As Object, ByVal pstrOutputFileName As Object)
        Dim intImageWidth, intImageHeight As Object
        Dim objPalette As Object
        Dim intColor As Object

        intImageWidth = ReadWordOfData()
        intImageHeight = ReadWordOfData()

        objDumpFile.WriteLine("Image dimensions: " & intImageWidth & "x" & intImageHeight)

        Dim objImage As Object = New Image

        Select Case pstrType
            Case "PP" '8 bits per pixel, 0x100 byte palette
                objPalette = LoadSaturnPalette(objDataFile, 256, 1)
                objImage.SetProperties(intImageWidth, intImageHeight, 8)
                For j = 0 To intImageHeight - 1
                    For k = 0 To intImageWidth - 1
                        objImage.SetPixel(k, j, ReadByteOfData())
                    Next k
                Next j
                objImage.ExportToBMP(pstrOutputFileName, objPalette)

            Case "pp" '4 bits per pixel, 0x10 byte palette
                objPalette = LoadSaturnPalette(objDataFile, 16, 1)
                objImage.SetProperties(intImageWidth, intImageHeight, 4)
                For j = 0 To intImageHeight - 1
                    ' Each byte holds two pixels, so a row of width 8 reads four bytes.
                    For k = 0 To (intImageWidth / 2) - 1
                        intColor = ReadByteOfData()
                        ' The high nibble is the left pixel: byte A7 gives index 10 at 2k and 7 at
                        ' 2k+1.
                        objImage.SetPixel(2 * k, j, (intColor \ 16) And &HF)
                        objImage.SetPixel(2 * k + 1, j, intColor And &HF)
                    Next k
                Next j
                objImage.ExportToBMP(pstrOutputFileName, objPalette)

            Case Else
                ' For an unknown tag only a message is shown, and no BMP is written for this item.
                MsgBox("DecodePP - ImageType is not valid: " & pstrType)
        End Select
    End Sub

End Module
