' Unpacks a SAL sound archive by walking its companion MAP file, and writes each part into a
' folder named after the SAL file, along with a tab-separated dump log. MAP records are read one
' after another until a record byte equals &HFF. The SAL stream is read strictly in step with
' them: the MAP start address is only logged, never used to seek, so parts must lie in the SAL in
' MAP order. Tone bank parts (DataID 0) are split into an offset table, entries and a sample area,
' and some entries become WAV files; every other part is copied raw to a .bin file.
Imports JalveTia.Scripting
Partial Module Module1
    ''' <summary>
    ''' pstrFolder is joined with "\", but pstrOutputFolder is concatenated directly, so it must
    ''' already end in a separator. The SAL, folder and output names come from strFileName,
    ''' upper-cased with ".MAP" replaced by ".SAL".
    ''' </summary>
    Public Sub DecodeSNDLEVxxMAP(ByVal pstrFolder, ByVal pstrFileName, ByVal pstrOutputFolder)

        Dim intDataByte
        Dim intEntriesOffset

        Dim intDataID
        Dim intPartNumber
        Dim intIDNumber

        Dim intL
        Dim intStartAddress
        Dim intAreaSize

        ' Either 1 or 2, chosen per entry from a flag bit, and used both to size the sound data
        ' and to pick the 8-bit or 16-bit copy loop.
        Dim intBytesPerSample

        Dim intEntryNumber
        ' Maps each entry number to that entry's byte offset from the start of the current tone
        ' bank area.
        Dim arrintEntrieAddress As Scripting.Dictionary
        Dim intNumberOfEntries
        Dim intIndex
        ' Maps each entry number to that entry's raw bytes, so the sound fields can be read after
        ' the sample area has been loaded.
        Dim arrintEntries As Scripting.Dictionary
        Dim intNumberOfEntryBytes
        Dim arrintEntry()
        Dim intEntriesAreaSize
        Dim intIndexRelatedToEntries
        Dim strLine

        ' Holds the bytes left in the area after the entries; position 0 corresponds to area
        ' offset intIndex.
        Dim arrintSampleAreaBytes

        Dim objSAL

        Dim intIndexRelatedToSound

        Dim objSoundFile
        Dim objDataBlockFile As Scripting.TextStream
        Dim objPaddingAfterFirstEntry As Scripting.TextStream

        Dim intSoundSourceControl
        Dim intLayerStartAddress
        Dim intLoopStartAddress
        Dim intLoopEndAddress
        Dim intNumberOfSoundBytes

        Dim intSoundByte

        Console.WriteLine(pstrFileName)

        'Open the data file in order to decode it:
        objDataFile = objFileSystemObject.OpenTextFile( _
          pstrFolder & "\" & pstrFileName, Scripting.IOMode.ForReading _
          )

        'Open the SAL file in order to read the sound data from it:
        objSAL = objFileSystemObject.OpenTextFile( _
          pstrFolder & "\" & _
          Replace(UCase(strFileName), ".MAP", ".SAL"), _
          Scripting.IOMode.ForReading _
          )

        'If the output folder doesn't exist yet...:
        If objFileSystemObject.FolderExists(pstrOutputFolder & _
          Replace(UCase(strFileName), ".MAP", ".SAL") & _
          " - Decoded") = False Then
            'Create the folder in which the extracted data will be saved:
            objFileSystemObject.CreateFolder(pstrOutputFolder & _
              Replace(UCase(strFileName), ".MAP", ".SAL") & _
              " - Decoded")
        End If

        'Open the dump file in order to write to it:
        objDumpFile = objFileSystemObject.OpenTextFile( _
          pstrOutputFolder & Replace(UCase(strFileName), ".MAP", ".SAL") & " - Decoded\zzzz Dump.txt", Scripting.IOMode.ForWriting, True _
          )

        objDumpFile.WriteLine("DataID: 0: Tone bank data, 1: Sequence data, 2: DSP program, 3: DSP work RAM")

        objDumpFile.WriteLine("ID number: 0-15 Identification number when there are several entries with the same DataID")

        ' Column heading for the per-record line written inside the loop.
        objDumpFile.WriteLine("intDataID" & vbTab & _
          "intIDNumber" & vbTab & _
          "intL" & vbTab & _
          "intStartAddress" & vbTab & _
          "intAreaSize")

        ' First byte of a MAP record; a value of &HFF ends the loop.
        intDataByte = ReadByteOfData()

        'Reset the part number to 0:
        intPartNumber = 0

        Do While Not (intDataByte = &HFF)

            ' Bits 4 to 6 give the DataID and the low nibble the ID number, so &H23 yields DataID
            ' 2 and ID number 3; bit 7 is dropped by And &H7.
            intDataID = (intDataByte \ 16) And &H7

            intIDNumber = intDataByte And &HF

            ' A 20-bit value: the low nibble of one byte times 65536 plus a word. For example &H01
            ' then &H2345 gives &H12345, which is 74565.
            intStartAddress = ((ReadByteOfData() And &HF) * 65536) + _
              ReadWordOfData()

            intL = ReadByteOfData()
            intAreaSize = _
              ((ReadByteOfData() And &HF) * 65536) + _
              ReadWordOfData()

            objDumpFile.WriteLine(intDataID & vbTab & _
              intIDNumber & vbTab & _
              intL & vbTab & _
              intStartAddress & vbTab & _
              intAreaSize)

            ' A fresh address table is built for each tone bank part, so entry numbers restart at
            ' 0 in every part.
            If intDataID = 0 Then

                arrintEntrieAddress = New Scripting.Dictionary

                ' The first offset is read high byte first; 00 10 gives 16. Entry 0 starts right
                ' after the offset table, so this value is also the table's size in bytes, and 16
                ' means 8 entries.
                intEntriesOffset = _
                  ((AscW(objSAL.Read(1)) * 256) + _
                  AscW(objSAL.Read(1)))

                intEntryNumber = 0

                arrintEntrieAddress.Add( _
                  intEntryNumber, _
                  intEntriesOffset _
                  )

                intEntryNumber = intEntryNumber + 1

                ' intIndex counts the bytes of this area consumed so far; it is 2 after the first
                ' offset and is later used to turn area addresses into sample array positions.
                intIndex = 2
                intNumberOfEntries = intEntriesOffset \ 2

                objDumpFile.WriteLine("intEntriesOffset : " & _
                  intEntriesOffset & vbNewLine & _
                  "intNumberOfEntries : " & _
                  intNumberOfEntries)

                ' Reads the remaining offsets. When the loop ends, intIndex equals
                ' intEntriesOffset, the point where entry 0's bytes begin.
                Do While intIndex < intEntriesOffset

                    arrintEntrieAddress.Add( _
                      intEntryNumber, _
                      (((AscW(objSAL.Read(1)) * 256) + _
                      AscW(objSAL.Read(1)))) _
                      )

                    objDumpFile.WriteLine( _
                      arrintEntrieAddress.Item( _
                      intEntryNumber) _
                      )

                    intIndex = intIndex + 2

                    intEntryNumber = intEntryNumber + 1

                Loop

                objDumpFile.WriteLine("Entries:")

                'Read all information on entries, so
                'that it can be validated later:
                arrintEntries = New Scripting.Dictionary

                ' The first four entries are sized by the gap to the next offset. This needs at
                ' least five offsets, so intEntriesOffset must be at least 10.
                For intEntryNumber = 0 To 3

                    ' Entries 0 to 3 take their size from the gap between consecutive offsets;
                    ' offsets 16 and 40 give 24 bytes.
                    intNumberOfEntryBytes = _
                      arrintEntrieAddress.Item( _
                      intEntryNumber + 1 _
                      ) - _
                      arrintEntrieAddress.Item( _
                      intEntryNumber _
                      )

                    ReDim arrintEntry(intNumberOfEntryBytes - 1)

                    strLine = ""

                    For intIndexRelatedToEntries = 0 To _
                      (intNumberOfEntryBytes - 1)

                        arrintEntry(intIndexRelatedToEntries) = _
                          AscW(objSAL.Read(1))

                        ' Kept in step with every byte read, so intIndex stays the current
                        ' position within the area.
                        intIndex = intIndex + 1

                        strLine = _
                          strLine & " " & _
                          Pad(Hex(arrintEntry( _
                          intIndexRelatedToEntries _
                          )), 2, "0")

                    Next

                    arrintEntries.Add(intEntryNumber, arrintEntry)

                    objDumpFile.WriteLine(strLine)

                Next

                ' From entry 4 on, the size comes from the entry's own header rather than the
                ' offset table. With fewer than five entries this loop does not run.
                For intEntryNumber = 4 To _
                  intNumberOfEntries - 1

                    ReDim arrintEntry(3)

                    arrintEntry(0) = AscW(objSAL.Read(1))
                    arrintEntry(1) = AscW(objSAL.Read(1))
                    arrintEntry(2) = AscW(objSAL.Read(1))
                    arrintEntry(3) = AscW(objSAL.Read(1))

                    strLine = _
                      Pad(Hex(arrintEntry(0)), 2, "0") & " " & _
                      Pad(Hex(arrintEntry(1)), 2, "0") & " " & _
                      Pad(Hex(arrintEntry(2)), 2, "0") & " " & _
                      Pad(Hex(arrintEntry(3)), 2, "0")

                    intIndex = intIndex + 4

                    ' Byte 2 counts extra 32-byte blocks: a value of 1 gives 4 + 32 * 2 = 68
                    ' bytes. ReDim Preserve keeps the four header bytes already read.
                    intEntriesAreaSize = 4 + _
                      (32 * (arrintEntry(2) + 1))

                    ReDim Preserve arrintEntry(intEntriesAreaSize - 1)

                    For intIndexRelatedToEntries = 4 To _
                      (intEntriesAreaSize - 1)

                        arrintEntry(intIndexRelatedToEntries) = _
                          AscW(objSAL.Read(1))

                        intIndex = intIndex + 1

                        strLine = _
                          strLine & " " & _
                          Pad(Hex(arrintEntry( _
                          intIndexRelatedToEntries _
                          )), 2, "0")

                    Next

                    arrintEntries.Add(intEntryNumber, arrintEntry)

                    objDumpFile.WriteLine(strLine)

                Next

                ' Everything left in the area is taken as sample data. An area of 5000 bytes with
                ' intIndex at 1200 gives 3800 bytes, at indices 0 to 3799.
                ReDim arrintSampleAreaBytes((intAreaSize - intIndex) - 1)

                For intEntryNumber = 0 To _
                  (UBound(arrintSampleAreaBytes))

                    arrintSampleAreaBytes( _
                      intEntryNumber _
                      ) = AscW(objSAL.Read(1))

                Next

                ' Only entries 4 onward are checked for sounds; entries 0 to 3 appear only in the
                ' dump.
                For intEntryNumber = 4 To _
                  intNumberOfEntries - 1

                    arrintEntry = arrintEntries.Item( _
                      intEntryNumber _
                      )

                    ' Bit 4 of byte 7 set means 8-bit samples. The "8" or "16" written here begins
                    ' the same dump line that the following WriteLine completes.
                    If ((arrintEntry(7) \ 16) And 1) = 1 Then

                        objDumpFile.Write("8" & vbTab)

                        intBytesPerSample = 1

                    Else

                        objDumpFile.Write("16" & vbTab)

                        intBytesPerSample = 2

                    End If

                    ' Bit 0 of byte 6 becomes the high bit and bit 7 of byte 7 the low bit, so the
                    ' result is 0 to 3. Bytes &H01 and &H90 give 3, and no WAV is written for that
                    ' entry.
                    intSoundSourceControl = _
                      (2 * (arrintEntry(6) And 1)) + _
                      (arrintEntry(7) \ 128)

                    ' Address of the sound data relative to the area start, built from the low
                    ' nibble of byte 7 and then bytes 8 and 9. &H02, &H10, &H00 gives 131072 +
                    ' 4096 = 135168.
                    intLayerStartAddress = _
                      ((arrintEntry(7) And 15) * 65536) + _
                      (arrintEntry(8) * 256) + _
                      arrintEntry(9)

                    ' The loop start is only logged; it does not affect the extracted length.
                    intLoopStartAddress = (arrintEntry(10) * 256) + _
                      arrintEntry(11)

                    intLoopEndAddress = (arrintEntry(12) * 256) + _
                      arrintEntry(13)

                    ' The loop end address is the last sample index. For example, 999 at 16 bits
                    ' gives 1000 * 2 = 2000 bytes.
                    intNumberOfSoundBytes = _
                      (intLoopEndAddress + 1) * _
                      intBytesPerSample

                    objDumpFile.WriteLine( _
                      "intSoundSourceControl : " & vbTab & _
                      intSoundSourceControl & vbTab & _
                      "intLayerStartAddress: " & vbTab & _
                      intLayerStartAddress & vbTab & _
                      "intLoopStartAddress: " & vbTab & _
                      intLoopStartAddress & vbTab & _
                      "intLoopEndAddress : " & vbTab & _
                      intLoopEndAddress & vbTab & _
                      "intNumberOfSoundBytes : " & vbTab & _
                      intNumberOfSoundBytes)

                    ' Only a sound source control of 0 produces a WAV file; other values are just
                    ' logged.
                    If intSoundSourceControl = 0 Then

                        ' The name encodes part number, DataID, ID number, entry number and bits
                        ' per sample, so each entry of each part gets its own file.
                        objSoundFile = _
                          objFileSystemObject.OpenTextFile( _
                          pstrOutputFolder & _
                          Replace(UCase(strFileName), ".MAP", ".SAL") & _
                          " - Decoded" & _
                          "\SALPart" & _
                          intPartNumber & _
                          "DataID" & _
                          intDataID & _
                          "IDNumber" & _
                          intIDNumber & _
                          "Sound" & _
                          intEntryNumber & _
                          "BPS" & _
                          (8 * intBytesPerSample) & _
                          ".wav", _
                          Scripting.IOMode.ForWriting, True)

                        ' The header gets the data length, a fixed rate of 11025 and the bit
                        ' depth, and is written before the samples that follow it.
                        objSoundFile.Write(BuildWAVHeader( _
                          intNumberOfSoundBytes, _
                          11025, _
                          8 * intBytesPerSample _
                          ))

                        If intBytesPerSample = 1 Then

                            For intIndexRelatedToSound = 0 To _
                              (intNumberOfSoundBytes - 1)

                                ' Subtracting intIndex maps an area address onto the sample array:
                                ' a layer start of 1500 with intIndex 1200 reads from element 300
                                ' onward.
                                intSoundByte = _
                                  arrintSampleAreaBytes(intLayerStartAddress - intIndex + intIndexRelatedToSound)

                                ' Adding or subtracting 128 turns signed two's complement bytes
                                ' into the unsigned form that 8-bit WAV uses: 0 becomes 128 and
                                ' &HFF (-1) becomes 127.
                                If intSoundByte < 128 Then

                                    intSoundByte = _
                                      intSoundByte + 128

                                Else

                                    intSoundByte = _
                                      intSoundByte - 128

                                End If

                                objSoundFile.Write( _
                                  ChrW(intSoundByte) _
                                  )

                            Next

                        Else

                            ' Each byte pair is written in reverse order, so the source bytes 12
                            ' 34 come out as 34 12. This matches the little-endian layout of
                            ' 16-bit WAV data when samples are stored high byte first.
                            For intIndexRelatedToSound = 0 To _
                              ((intNumberOfSoundBytes / 2) - 1)

                                objSoundFile.Write( _
                                  ChrW(arrintSampleAreaBytes( _
                                    ((intLayerStartAddress - intIndex) + _
                                    (2 * intIndexRelatedToSound)) + 1)) & _
                                  ChrW(arrintSampleAreaBytes( _
                                    (intLayerStartAddress - intIndex) + _
                                    (2 * intIndexRelatedToSound))) _
                                  )

                            Next

                        End If

                        objSoundFile.Close()

                    End If

                Next

            Else

                ' Parts other than tone banks are copied verbatim: exactly intAreaSize characters,
                ' which also advances the SAL stream to the next part.
                objDataBlockFile = objFileSystemObject.OpenTextFile( _
                  pstrOutputFolder & _
                  Replace(UCase(strFileName), ".MAP", ".SAL") & _
                  " - Decoded" & _
                  "\SALPart" & _
                  intPartNumber & _
                  "DataID" & _
                  intDataID & _
                  "IDNumber" & _
                  intIDNumber & _
                  ".bin", _
                  Scripting.IOMode.ForWriting, True)


                objDataBlockFile.Write(objSAL.Read(intAreaSize))

                objDataBlockFile.Close()

            End If


            ' After part 0, whatever its DataID, 2752 more SAL bytes are copied out, so reading of
            ' part 1 starts after them.
            If (intPartNumber = 0) Then

                objPaddingAfterFirstEntry = _
                  objFileSystemObject.OpenTextFile( _
                  pstrOutputFolder & _
                  Replace(UCase(strFileName), ".MAP", ".SAL") & _
                  " - Decoded" & _
                  "\SALPart" & _
                  intPartNumber & _
                  "PaddingAfterFirstEntry.bin", _
                  Scripting.IOMode.ForWriting, True)

                objPaddingAfterFirstEntry.Write(objSAL.Read(2752))

                'Close the current extraction file:
                objPaddingAfterFirstEntry.Close()

            End If


            ' Fetches the next record's first byte. The part number counts records and keeps
            ' output names unique across parts.
            intDataByte = ReadByteOfData()

            intPartNumber = _
              intPartNumber + 1

        Loop

        objSAL.Close()

        objDataFile.Close()

        objDumpFile.Close()

    End Sub
End Module
