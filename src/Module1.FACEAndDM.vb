Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.IO
Partial Module Module1
	
	
	Public Sub DecodeFACEBIN(ByVal pstrFolder, ByVal pstrFileName, ByVal pstrOutputFolder)
		
		Dim objPalette As Object
		Dim objImage As Object
		
		Dim lngFileSize As Object
		Dim lngStartOffsets(19) As Object
		Dim lngSizes(19) As Object
		Dim bytRepackedData As Object
		Dim bytRawData() As Object

		Dim lngItemNumber As Object
		Dim lngCurrentSourcePosition As Object
		Dim lngX As Object
		Dim lngY As Object
		Dim lngXU As Object
		Dim lngYU As Object
		
		Console.WriteLine(pstrFileName)
		'Open Source File
		objDataFile = objFileSystemObject.OpenTextFile(pstrFolder & "\" & pstrFileName, Scripting.IOMode.ForReading, False)
		
		'Create output folder
		If Not objFileSystemObject.FolderExists(pstrOutputFolder & pstrFileName & " - Decoded") Then
			objFileSystemObject.CreateFolder(pstrOutputFolder & pstrFileName & " - Decoded")
		End If
		
		objDumpFile = objFileSystemObject.OpenTextFile(pstrOutputFolder & pstrFileName & " - Decoded\zzzz Dump.txt", Scripting.IOMode.ForWriting, True)
		
		' Header reads advance the file position, so none may be dropped or reordered, even the
		' values that are only logged.
		objDumpFile.WriteLine("Block ID: " & objDataFile.Read(4))
		lngFileSize = ReadDWordOfData
		objDumpFile.WriteLine("Block size (file size): " & lngFileSize)
		objDumpFile.WriteLine("Number of items in file: " & ReadWordOfData)
		objDumpFile.WriteLine("Unknown word: " & ReadWordOfData)
		objDumpFile.WriteLine("Unknown dword: " & ReadDWordOfData)
		
		For lngItemNumber = 0 To 19
			lngStartOffsets(lngItemNumber) = ReadWordOfData
		Next 
		
		
		'Calculate block size - remember that some may be padded so we are going to work it out using file lengths and pad data
		
		For lngItemNumber = 0 To 18
			' Sizes come from the gap to the next offset, so any padding is counted in an item;
			' offsets 40 and 2216 give 2176 bytes.
			lngSizes(lngItemNumber) = lngStartOffsets(lngItemNumber + 1) - lngStartOffsets(lngItemNumber)
		Next 
		
		' After the loop above, lngItemNumber is 19, so the last item runs from its offset to the
		' end of the file.
		lngSizes(19) = lngFileSize - lngStartOffsets(lngItemNumber)
		
		
		'Start decoding the champions' faces. Item #1-6 are the base screens.
		'Item #19 is the cursor but the blocks do not relate to the image at
		'all.
		ReDim bytRawData(0)
		
		For lngItemNumber = 0 To 19
			objDumpFile.WriteLine("Processing item #" & lngItemNumber)
			
			' Each item's palette sits just before its compressed data, so the palette read must
			' come first.
			objPalette = LoadSaturnPalette(objDataFile, 64, 1)
			
			objImage = New Image
			objImage.SetProperties(56, 56, 8)
			' The 128 bytes read as the palette come off the item's size; a 2176-byte item leaves
			' indices 0 to 2047.
			ReDim bytRepackedData(lngSizes(lngItemNumber) - 128 - 1)
			
			For lngCurrentSourcePosition = 0 To UBound(bytRepackedData)
				bytRepackedData(lngCurrentSourcePosition) = ReadByteOfData
			Next 
			
			DecodePRS3(bytRepackedData, bytRawData, objDumpFile)
			
			'Calculate the start of the next useful point of the image
			'The image has no values for the transparency. Colour 0 is
			'usable.
			lngCurrentSourcePosition = 0
			
			'Add in the pixels
			For lngYU = 0 To objImage.Height \ 8 - 1
				' 56 \ 8 gives 7 by 7 tiles of 8x8 pixels, one byte per pixel, so 3136 decoded
				' bytes are used.
				For lngXU = 0 To objImage.Width \ 8 - 1
					For lngY = 0 To 7
						For lngX = 0 To 7
							objImage.SetPixel(8 * lngXU + lngX, 8 * lngYU + lngY, bytRawData(lngCurrentSourcePosition))
							lngCurrentSourcePosition = lngCurrentSourcePosition + 1
						Next 
					Next 
				Next 
			Next 
			
			'Write the file
			objImage.ExportToBMP(pstrOutputFolder & pstrFileName & " - Decoded\ChampionFace" & lngItemNumber & ".bmp", objPalette)
		Next 
		objDataFile.Close()
		objDumpFile.Close()
		
	End Sub
	
	Public Sub DecodeDMBIN(ByVal pstrFolder, ByVal pstrFileName, ByVal pstrOutputFolder)
		
		Dim objPalette As Object
		Dim objImage As Object
		
		Dim bytRepackedData(1012) As Object
		Dim bytPRS3Data(0) As Object
		
		Dim lngCurrentSourcePosition As Object
		Dim lngX As Object
		Dim lngY As Object
		Dim lngXU As Object
		Dim lngYU As Object

		'Open Source File
		Console.WriteLine(pstrFileName)
		objDataFile = objFileSystemObject.OpenTextFile(pstrFolder & "\" & pstrFileName, Scripting.IOMode.ForReading, False)
		
		'Create output folder
		If Not objFileSystemObject.FolderExists(pstrOutputFolder & pstrFileName & " - Decoded") Then
			objFileSystemObject.CreateFolder(pstrOutputFolder & pstrFileName & " - Decoded")
		End If
			
		objDumpFile = objFileSystemObject.OpenTextFile(pstrOutputFolder & pstrFileName & " - Decoded\zzzz Dump.txt", Scripting.IOMode.ForWriting, True)

		' Everything before the palette is skipped; only the one image at this fixed position is
		' decoded.
		objDataFile.Read(231636)
		
		'Load in the palette
		objPalette = LoadSaturnPalette(objDataFile, 16, 1)
		
		'Load in the file
		For lngCurrentSourcePosition = 0 To UBound(bytRepackedData)
			bytRepackedData(lngCurrentSourcePosition) = ReadByteOfData
		Next 
		
		'Set up the image and decode the data
		objImage = New Image
		objImage.SetProperties(128, 64, 8)
		
		DecodePRS3(bytRepackedData, bytPRS3Data, objDumpFile)
		
		'Add in the pixels
		lngCurrentSourcePosition = 0
		For lngY = 0 To 7
			For lngX = 0 To 15
				For lngYU = 0 To 7
					For lngXU = 0 To 3
						' Two 4-bit pixels per byte, high nibble on the left; 16x8 tiles of 32
						' bytes use 4096 decoded bytes.
						objImage.SetPixel(8 * lngX + 2 * lngXU, 8 * lngY + lngYU, bytPRS3Data(lngCurrentSourcePosition) \ 16 And 15)
						objImage.SetPixel(8 * lngX + 2 * lngXU + 1, 8 * lngY + lngYU, bytPRS3Data(lngCurrentSourcePosition) And 15)
						lngCurrentSourcePosition = lngCurrentSourcePosition + 1
					Next 
				Next 
			Next 
		Next 
		
		'Write the file
		objImage.ExportToBMP(pstrOutputFolder & pstrFileName & " - Decoded\PRS3Image.bmp", objPalette)
		objDataFile.Close()
		objDumpFile.Close()
		
	End Sub

End Module
