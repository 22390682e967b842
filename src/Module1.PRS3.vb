Partial Module Module1

    ' Decodes the compression used for PRS3.
    Public Sub DecodePRS3(ByVal parrCompressedBytes As Object, ByRef parrUnCompressedBytes() As Object, ByVal pobjDumpFile As Object)

        Dim intLowByte As Object, intHighByte As Object, intCompressedSize As Object
        Dim intCompressedPosition As Object = 0
        Dim intBranch As Object, intControlByte As Object, intLength As Object, intOffset As Object, intUnCompressedSize As Object
        Dim intUnCompressedPosition As Object = 0

        Dim i As Object, count As Object

        '*** Sanity checks

        'make sure we've got the right label
        If parrCompressedBytes(0) <> 80 Or parrCompressedBytes(1) <> 82 Or parrCompressedBytes(2) <> 83 Or parrCompressedBytes(3) <> 51 _
                 Or parrCompressedBytes(4) <> 0 Or parrCompressedBytes(5) <> 0 Or parrCompressedBytes(6) <> 0 Or parrCompressedBytes(7) <> 1 Then
            MsgBox("Not a PRS3 item !")
            Throw New System.IO.InvalidDataException
        End If

        ' Both sizes are 32-bit big-endian, at bytes 8-11 and 12-15. For example, bytes 00 00 12
        ' 34 give 4660.
        intUnCompressedSize = (parrCompressedBytes(8) * 256 + parrCompressedBytes(9)) * 65536 + (parrCompressedBytes(10) * 256 + parrCompressedBytes(11))
        intCompressedSize = (parrCompressedBytes(12) * 256 + parrCompressedBytes(13)) * 65536 + (parrCompressedBytes(14) * 256 + parrCompressedBytes(15))

        ' A zero size gives an empty array, and the decode loop below never runs.
        ReDim parrUnCompressedBytes(intUnCompressedSize - 1)

        pobjDumpFile.WriteLine("[DecodePRS3] Uncompressed data size: " & intUnCompressedSize & vbCrLf & "[DecodePRS3] Compressed data size: " & intCompressedSize)

        ' The compressed stream starts right after the 16-byte header.
        intCompressedPosition = &H10

        While intUnCompressedPosition < intUnCompressedSize

            ' Each control byte governs up to eight items, starting from its lowest bit.
            intControlByte = parrCompressedBytes(intCompressedPosition)
            intCompressedPosition += 1

            For count = 0 To 7

                ' A set bit means a literal byte and a clear bit means a back-reference. For
                ' example, &H05 makes items 0 and 2 literals.
                intBranch = (intControlByte \ 2 ^ count) And 1

                ' Once the output is full, the control byte's remaining bits are skipped and no
                ' more input is read.
                If intUnCompressedPosition < intUnCompressedSize Then
                    If intBranch = 1 Then
                        '* uncompressed data
                        parrUnCompressedBytes(intUnCompressedPosition) = parrCompressedBytes(intCompressedPosition)
                        intCompressedPosition += 1
                        intUnCompressedPosition += 1
                    Else
                        '* count and offset
                        intLowByte = parrCompressedBytes(intCompressedPosition)
                        intHighByte = parrCompressedBytes(intCompressedPosition + 1)
                        ' The offset is 12 bits: the high nibble of the second byte, then the
                        ' first byte. The length is the low nibble plus 3, so it runs from 3 to
                        ' 18.
                        intOffset = ((intHighByte \ 16) And &HF) * 256 + intLowByte
                        If intOffset >= 4060 Then
                            intOffset -= 4096
                        End If
                        intOffset += 18
                        ' Adds 4096 until the source is within 4095 bytes behind the write
                        ' position. For example, bytes 10 25 give offset 546 and length 8. At
                        ' position 5000 the offset becomes 4642.
                        While intUnCompressedPosition - intOffset > 4095
                            intOffset += 4096
                        End While
                        intLength = (intHighByte And &HF) + 3

                        intCompressedPosition += 2
                        For i = 1 To intLength
                            ' A copy can stop partway when the output fills.
                            If intUnCompressedPosition >= intUnCompressedSize Then Exit For
                            ' Source bytes outside the output array decode as zero.
                            If intOffset + i - 1 < 0 OrElse intOffset + i - 1 >= intUnCompressedSize Then
                                parrUnCompressedBytes(intUnCompressedPosition) = 0
                            Else
                                ' Copies one byte at a time, so a source that overlaps the
                                ' destination repeats bytes written in this same copy.
                                parrUnCompressedBytes(intUnCompressedPosition) = parrUnCompressedBytes(intOffset + i - 1)
                            End If
                            intUnCompressedPosition += 1
                        Next
                    End If
                End If
            Next
        End While

        pobjDumpFile.Write("[DecodePRS3] Padding bytes: ")

        ' Logs, in hex, any input bytes after the 16-byte header and the declared compressed size.
        If intCompressedSize + &H10 <= UBound(parrCompressedBytes) Then
            'We write the next bytes after
            For i = intCompressedSize + &H10 To UBound(parrCompressedBytes)
                pobjDumpFile.Write(Pad(Hex(parrCompressedBytes(i)), 2, "0"))
            Next

        Else
            pobjDumpFile.Write("None")
        End If


        pobjDumpFile.WriteLine()


        If intUnCompressedPosition <> intUnCompressedSize Then pobjDumpFile.WriteLine("intUnCompressedPosition : " & intUnCompressedPosition & vbCrLf & "intUncompressedDataSize : " & intUnCompressedSize)


    End Sub

End Module
