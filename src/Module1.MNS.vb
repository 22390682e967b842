Option Strict Off
Option Explicit On
Partial Module Module1

	Private objDataFile As Scripting.TextStream
	Private objDumpFile As Scripting.TextStream
	Private objFileSystemObject As Scripting.FileSystemObject

	Sub DecodeMNS(ByVal pstrFolder, ByVal pstrFileName, ByVal pstrOutputFolder)
		Dim intMOTNOffset As Object
		Dim intTEXTOffset As Object
		Dim intTEXTRecordCount As Object
		Dim i, J, k As Object
		Dim intPixelWord As Object
		Dim colTEXTFields As Object
		Dim intTheColor As Object
		Dim objImage As Object

		Console.WriteLine((pstrFileName))

		objDataFile = objFileSystemObject.OpenTextFile((pstrFolder & "\") & pstrFileName, Scripting.IOMode.ForReading, False)

		' The output path is built by joining pstrOutputFolder and the file name with no
		' separator, so pstrOutputFolder must already end in a backslash, unlike pstrFolder, which
		' gets one added.
		If Not (objFileSystemObject.FolderExists(pstrOutputFolder & pstrFileName & " - Decoded")) Then
			objFileSystemObject.CreateFolder(pstrOutputFolder & pstrFileName & " - Decoded")
		End If

		' ForWriting with True creates the dump or overwrites it.
		objDumpFile = objFileSystemObject.OpenTextFile((pstrOutputFolder & pstrFileName) & " - Decoded\zzzz Dump.txt", Scripting.IOMode.ForWriting, True)

		objDumpFile.WriteLine("File Signature: " & objDataFile.Read(4))
		objDumpFile.WriteLine("File size: " & ReadDWordOfData())
		objDumpFile.WriteLine("Dword1: " & ReadDWordOfData())
		objDumpFile.WriteLine("Dword2: " & ReadDWordOfData())
		objDumpFile.WriteLine("Dword3: " & ReadDWordOfData())
		objDumpFile.WriteLine("Dword4: " & ReadDWordOfData())
		objDumpFile.WriteLine("Dword5: " & ReadDWordOfData())
		objDumpFile.WriteLine("Dword6: " & ReadDWordOfData())
		' Only the TEXT offset is used for navigation; the MOTN offset is just logged.
		intMOTNOffset = ReadDWordOfData()
		intTEXTOffset = ReadDWordOfData()
		objDumpFile.WriteLine("intMOTNOffset: " & intMOTNOffset)
		objDumpFile.WriteLine("intTEXTOffset: " & intTEXTOffset)
		objDumpFile.WriteLine("Unknown: " & ReadDWordOfData())


		' The stream only moves forward, so the header's 44 characters (a 4-character signature
		' plus ten dword reads) are subtracted to land on the TEXT chunk; an offset of 100 skips
		' 56 characters.
		objDataFile.Read(intTEXTOffset - 44)

		objDumpFile.WriteLine("TEXT Signature: " & objDataFile.Read(4))
		objDumpFile.WriteLine("TEXT size: " & ReadDWordOfData())

		intTEXTRecordCount = ReadDWordOfData()
		objDumpFile.WriteLine("TEXTDword1: " & ReadDWordOfData())
		objDumpFile.WriteLine("TEXTDword2: " & ReadDWordOfData())
		objDumpFile.WriteLine("TEXTDword3: " & ReadDWordOfData())
		objDumpFile.WriteLine("TEXTDword4: " & ReadDWordOfData())
		objDumpFile.WriteLine("TEXTDword5: " & ReadDWordOfData())
		objDumpFile.WriteLine("TEXTDword6: " & ReadDWordOfData())

		' The upper bound equals the record count, so there are count+1 rows, and the loop below
		' reads that many 10-word rows; a count of 3 consumes 40 words before pixel data.
		ReDim colTEXTFields(CInt(intTEXTRecordCount), 9)

		For J = 0 To intTEXTRecordCount
			For i = 0 To 9
				colTEXTFields(J, i) = ReadWordOfData()
				objDumpFile.Write(colTEXTFields(J, i) & vbTab)
			Next i
			objDumpFile.WriteLine("")
		Next J

		' Pixel data follows the table directly, one word per pixel, row by row, with fields 3 and
		' 4 bounding columns and rows.
		For J = 0 To intTEXTRecordCount - 1
			objImage = New Image
			objImage.SetProperties(colTEXTFields(J, 3), colTEXTFields(J, 4), 24)

			For k = 0 To colTEXTFields(J, 4) - 1
				For i = 0 To colTEXTFields(J, 3) - 1
					intPixelWord = ReadWordOfData()
					' Three 5-bit fields (bits 0-4, 5-9, 10-14) are each scaled from 0..31 to
					' 0..255 and packed low, middle and high byte; 16 becomes 131, and 32767
					' becomes 16777215.
					intTheColor = (((intPixelWord And 31) * 255) \ 31) + ((((intPixelWord \ 32) And 31) * 255) \ 31) * 256 + ((((intPixelWord \ 1024) And 31) * 255) \ 31) * 65536
					objImage.SetPixel(i, k, intTheColor)
				Next i
			Next k

			' Each record yields one BMP, numbered by its row index.
			objImage.ExportToBMP(pstrOutputFolder & pstrFileName & " - Decoded\TEXTImage " & J & ".bmp", Nothing)
		Next J
		objDataFile.Close()
		objDumpFile.Close()
	End Sub

End Module
