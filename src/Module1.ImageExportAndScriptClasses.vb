' Turns an Image's pixel array into an uncompressed BMP file and writes it to disk, and can also
' dump the pixels as tab-separated text. ExportToBMP works out row padding, then builds the
' 14-byte file header and the 40-byte info header with IntToString's little-endian encoding. It
' appends palette data for depths other than 24, then packs the rows bottom-up into a
' StringBuilder wrapper before one write through a Scripting TextStream. WScript gives static
' access to the entry assembly's path, its file name and the command-line arguments.
Partial Module Module1
    Partial Public Class Image

        ''' <summary>
        ''' Pixel bytes are only written for depths 4, 8 and 24, and the palette is only read when
        ''' the depth is not 24.
        ''' </summary>
        Public Sub ExportToBMP(ByVal pstrFileName, ByVal pobjPalette)
            Dim intNibbleCount, intByteValue, intPadding
            Dim objData, objBuilder, intDataOffset, objPixel
            Dim intPixelDataSize, intNumberOfColors, intRow, intColumn, intPadIdx
            ' Padding is counted in bits so that each row fills a multiple of 32 bits. For
            ' example, width 5 at 24 bits is 120 bits, 120 mod 32 is 24, so 8 bits (one byte) are
            ' added.
            intPadding = intWidth * intBitDepth
            If intPadding >= 32 Then
                intPadding = intPadding Mod 32
                If intPadding <> 0 Then intPadding = 32 - intPadding
            Else
                intPadding = 32 - intPadding
            End If
            If intBitDepth <> 24 Then
                intNumberOfColors = pobjPalette.NumberOfColors
            Else
                intNumberOfColors = 0
            End If
            ' 54 is the 14-byte file header plus the 40-byte info header, and each palette entry
            ' adds 4 bytes.
            intDataOffset = 54 + 4 * intNumberOfColors
            ' Width 5, depth 24 and height 2 give (120 + 8) * 2 / 8 = 32 bytes of pixel data.
            intPixelDataSize = (intWidth * intBitDepth + intPadding) * intHeight / 8

            '== Write and export BMP
            objData = "BM"
            ' The total file size goes here, followed by two zero reserved words and then the
            ' offset where the pixels start.
            objData = objData & IntToString(intDataOffset + intPixelDataSize)
            objData = objData & Chr(0) & Chr(0)
            objData = objData & Chr(0) & Chr(0)
            objData = objData & IntToString(intDataOffset)

            ' Gives the info header size of 40, then the width and height, one colour plane, and
            ' the bit depth as a 16-bit value.
            objData = objData & Chr(40) & Chr(0) & Chr(0) & Chr(0)

            objData = objData & IntToString(intWidth)
            objData = objData & IntToString(intHeight)

            objData = objData & Chr(1) & Chr(0)

            objData = objData & ChrW(intBitDepth) & Chr(0)
            ' A compression value of zero marks the pixel data as uncompressed.
            objData = objData & Chr(0) & Chr(0) & Chr(0) & Chr(0)
            objData = objData & IntToString(intPixelDataSize)

            ' Chr(19) and Chr(11) encode 19 + 11 * 256 = 2835 pixels per metre, first for the
            ' horizontal resolution and then for the vertical.
            objData = objData & Chr(19) & Chr(11) & Chr(0) & Chr(0)
            objData = objData & Chr(19) & Chr(11) & Chr(0) & Chr(0)

            ' The same count fills both the colours-used field and the important-colours field.
            objData = objData & IntToString(intNumberOfColors)
            objData = objData & IntToString(intNumberOfColors)
            If intBitDepth <> 24 Then
                objData = objData & pobjPalette.GetBMPData
            End If

            objBuilder = New StringBuilder
            objBuilder.Append(objData)

            Select Case intBitDepth
                Case 4
                    ' Changes padding bits into nibbles. For example, width 5 gives 20 bits and 12
                    ' padding bits, which is 3 nibbles, so each row is 8 nibbles or 4 bytes.
                    intPadding = intPadding \ 4
                    intNibbleCount = 0
                    intByteValue = 0
                    ' BMP rows run bottom-up, so the last row of the row-major arrData is written
                    ' first.
                    For intRow = intHeight - 1 To 0 Step -1
                        For intColumn = 0 To intWidth - 1
                            ' The first pixel of each pair becomes the high nibble, so values need
                            ' to be 0 to 15.
                            intByteValue = intByteValue * 16 + arrData(intRow * intWidth + intColumn)
                            intNibbleCount = intNibbleCount + 1
                            If intNibbleCount = 2 Then
                                objBuilder.Append(ChrW(intByteValue))
                                intByteValue = 0
                                intNibbleCount = 0
                            End If
                        Next
                        If intPadding <> 0 Then
                            For intPadIdx = 0 To intPadding - 1
                                intByteValue = intByteValue * 16 + 0
                                intNibbleCount = intNibbleCount + 1
                                If intNibbleCount = 2 Then
                                    objBuilder.Append(ChrW(intByteValue))
                                    intByteValue = 0
                                    intNibbleCount = 0
                                End If
                            Next
                            ' A leftover nibble is moved into the high half and flushed, so the
                            ' next row starts on a byte boundary.
                            If intNibbleCount = 1 Then
                                objBuilder.Append(ChrW(intByteValue * 16))
                                intNibbleCount = 0
                            End If
                        End If
                    Next

                Case 8
                    ' Padding bits become whole zero bytes, because each pixel here is exactly one
                    ' byte.
                    intPadding = intPadding \ 8
                    For intRow = intHeight - 1 To 0 Step -1
                        For intColumn = 0 To intWidth - 1
                            objBuilder.Append(ChrW(arrData(intRow * intWidth + intColumn)))
                        Next
                        If intPadding <> 0 Then
                            For intPadIdx = 0 To intPadding - 1
                                objBuilder.Append(Chr(0))
                            Next
                        End If
                    Next

                Case 24
                    intPadding = intPadding \ 8
                    For intRow = intHeight - 1 To 0 Step -1
                        For intColumn = 0 To intWidth - 1
                            ' Each pixel is a packed integer and is written as three bytes: bits
                            ' 16 to 23 first, then bits 8 to 15, then bits 0 to 7.
                            objPixel = arrData(intRow * intWidth + intColumn)
                            objBuilder.Append(ChrW(objPixel \ 65536 And 255))
                            objBuilder.Append(ChrW(objPixel \ 256 And 255))
                            objBuilder.Append(ChrW(objPixel And 255))
                        Next
                        If intPadding <> 0 Then
                            For intPadIdx = 0 To intPadding - 1
                                objBuilder.Append(Chr(0))
                            Next
                        End If
                    Next
            End Select

            Dim fso As Scripting.FileSystemObject
            Dim stream As Scripting.TextStream
            fso = New Scripting.FileSystemObject
            ' ForWriting replaces an existing file. True creates the file if it is missing.
            stream = fso.OpenTextFile(pstrFileName, Scripting.IOMode.ForWriting, True)
            ' The whole file, from the headers through the padded rows, is written in a single
            ' call.
            stream.Write(objBuilder.ToString)
            stream.Close()

        End Sub

        ''' <summary>
        ''' Encodes a value as four characters, lowest byte first. For example, 1078 = 4 * 256 + 54
        ''' gives the character codes 54, 4, 0, 0.
        ''' </summary>
        Private Function IntToString(ByVal pintValue)
            Dim intByte0, intByte1, intByte2, intByte3
            Dim strValue
            intByte0 = pintValue And 255
            intByte1 = (pintValue \ 256) And 255
            intByte2 = (pintValue \ 65536) And 255
            intByte3 = (pintValue \ 16777216) And 255
            strValue = ChrW(intByte0) & ChrW(intByte1) _
                     & ChrW(intByte2) & ChrW(intByte3)
            IntToString = strValue
        End Function

        ''' <summary>
        ''' Walks the rows top-down, puts tabs between columns and ends every row with CRLF,
        ''' including the last one.
        ''' </summary>
        Public Function TextDump()
            Dim strData
            Dim intRow, intColumn

            strData = ""
            For intRow = 0 To Height - 1
                For intColumn = 0 To Width - 1
                    strData = strData & arrData(intRow * intWidth + intColumn)
                    If intColumn <> Width - 1 Then
                        strData = strData & vbTab
                    End If
                Next
                strData = strData & vbCrLf
            Next
            TextDump = strData
        End Function
    End Class

    ''' <summary>
    ''' Wraps System.Text.StringBuilder so that callers can append untyped values and read back a
    ''' single string.
    ''' </summary>
    Public Class StringBuilder
        Private buff As System.Text.StringBuilder
        Public Sub New()
            buff = New System.Text.StringBuilder
        End Sub
        Public Sub Append(ByVal strValue)
            buff.Append(strValue)
        End Sub
        Public Overrides Function ToString() As String
            ToString = buff.ToString
        End Function
    End Class

    Public Class WScript
        Public Shared ReadOnly Property ScriptFullName() As String
            Get
                ' Both script-name properties come from the entry assembly's file location.
                Return System.Reflection.Assembly.GetEntryAssembly.Location
            End Get
        End Property

        Public Shared ReadOnly Property ScriptName() As String
            Get
                Return System.IO.Path.GetFileName(System.Reflection.Assembly.GetEntryAssembly.Location)
            End Get
        End Property

        Public Shared ReadOnly Property Arguments() As List(Of String)
            Get
                ' Each read builds a new list from the command-line arguments, so changing the
                ' list has no effect on later reads.
                Return New List(Of String)(My.Application.CommandLineArgs)
            End Get
        End Property
    End Class
End Module
