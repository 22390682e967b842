Option Strict Off
Option Explicit On

Imports JalveTia.Scripting

Partial Module Module1
	
	
	''' <summary>
	''' Builds a 44-byte mono PCM header, so the RIFF size is 36 plus the data size. Any depth other
	''' than 8 or 16 shows a message and throws.
	''' </summary>
	Public Function BuildWAVHeader(ByVal SoundDataSize As Object, ByVal SampleRate As Object, ByVal BitsPerSample As Object) As Object
		
		If BitsPerSample = 8 Then
			BuildWAVHeader = "RIFF" & IntToString(36 + SoundDataSize) & "WAVEfmt " & Chr(16) & Chr(0) & Chr(0) & Chr(0) & Chr(1) & Chr(0) & Chr(1) & Chr(0) & IntToString(SampleRate) & IntToString(SampleRate) & Chr(1) & Chr(0) & Chr(8) & Chr(0) & "data" & IntToString(SoundDataSize)
		ElseIf BitsPerSample = 16 Then 
			' The byte rate is SampleRate times the 2-byte block, so 22050 Hz gives 44100.
			BuildWAVHeader = "RIFF" & IntToString(36 + SoundDataSize) & "WAVEfmt " & Chr(16) & Chr(0) & Chr(0) & Chr(0) & Chr(1) & Chr(0) & Chr(1) & Chr(0) & IntToString(SampleRate) & IntToString(SampleRate * 2) & Chr(2) & Chr(0) & Chr(16) & Chr(0) & "data" & IntToString(SoundDataSize)
		Else
			MsgBox("Invalid BitsPerSample value in BuildWAVHeader: " & BitsPerSample)
			Throw New System.IO.InvalidDataException
		End If
	End Function
	
	Public Sub DecodeSMAPxxBIN(pstrFolder, pstrFileName, pstrOutputFolder)
		
		Dim lngX, lngY, lngDestX, lngDestY As Object
		Dim MegaImage As Object
		
		System.Console.WriteLine(pstrFileName)
		
		objDataFile = objFileSystemObject.OpenTextFile(pstrFolder & "\" & pstrFileName, Scripting.IOMode.ForReading, False)
		
		' The output folder is joined without a separator, so it must end with a backslash.
		If Not objFileSystemObject.FolderExists(pstrOutputFolder & "SMAPxxBIN - Decoded") Then
			objFileSystemObject.CreateFolder(pstrOutputFolder & "SMAPxxBIN - Decoded")
		End If
		
		' Every header field must be read in file order, unknown ones included, because the
		' pointer table and palette follow directly.
		Dim lngFileIDSignature As Object = objDataFile.Read(4)
		Dim lngFileChunkSize As Object = ReadDWordOfData()
		
		Dim lngSmapxxImageWidth As Object = ReadDWordOfData()
		
		Dim lngTileMapSize As Object = ReadDWordOfData()
		Dim lngUnknown4 As Object = ReadDWordOfData()
		Dim lngUnknown5 As Object = ReadDWordOfData()
		Dim lngUnknown6 As Object = ReadDWordOfData()
		Dim lngTileDataSize As Object = ReadDWordOfData()
		
		
		' The table holds 2-byte entries, and the 80x76 tile grid below reads 6080 of them, so
		' this size must be at least 12160.
		Dim aryTileMap(lngTileMapSize / 2 - 1) 'Stores the tile map entries
		Dim i As Object
		For i = 0 To UBound(aryTileMap)
			aryTileMap(i) = ReadWordOfData()
		Next 
		
		Dim aryPalette As Object = LoadSaturnPalette(objDataFile, 256, 1)
		
		'Get the 256-color palette; these SMAPxx_BIN files are always 256-color
		
		Dim arySmapxxPack(lngTileDataSize / 64 - 1) 'Stores the 8x8 tiles
		
		Dim lngHorizontalFlip, lngVerticalFlip, lngTileNumber As Object
		' Each tile is 64 bytes, so a 4096-byte block gives 64 tiles.
		For i = 0 To UBound(arySmapxxPack) 'The rest of the file consists of 8x8 tiles with one byte per pixel, each byte being an index into the palette.
			arySmapxxPack(i) = New Image
			arySmapxxPack(i).SetProperties(8, 8, 8)
			For lngY = 0 To 7
				
				For lngX = 0 To 7
					arySmapxxPack(i).SetPixel(lngX, lngY, ReadByteOfData())
				Next 
			Next 
		Next 
		
		' SetProperties sets the dimensions of this image to 640x608
		MegaImage = New Image
		MegaImage.SetProperties(640, 608, 8)
		' Tiles are 8x8 and are here being drawn in rows of 80 from the small SMAPxxPack images.
		' Note that SMAPxxPack is an array of 8x8 8bpp images
		For lngDestY = 0 To 75
			For lngDestX = 0 To 79
				' Bits 1 to 13 select the tile, and bits 14 and 15 are passed on separately; e.g.
				' 49164 gives tile 6 with both bits set.
				lngTileNumber = (aryTileMap(lngDestY * 80 + lngDestX) \ 2) And 8191 ' Get the appropriate tile
				lngHorizontalFlip = (aryTileMap(lngDestY * 80 + lngDestX) \ 16384) And 1 ' Bit 14: horizontal flip
				lngVerticalFlip = aryTileMap(lngDestY * 80 + lngDestX) \ 32768 ' Bit 15: vertical flip
				MegaImage.PutImage(8 * lngDestX, 8 * lngDestY, arySmapxxPack(lngTileNumber), lngHorizontalFlip, lngVerticalFlip)
			Next 
		Next 
		
		MegaImage.ExportToBMP(pstrOutputFolder & "SMAPxxBIN - Decoded\" & pstrFileName & ".bmp", aryPalette)
		objDataFile.Close()
		
	End Sub
End Module
