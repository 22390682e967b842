Public Class ResTests

    ''' <summary>
    ''' A RES* archive: 0 FONT, 1 PLRD, 2 an unknown block, 3 to 7 TEXT (block 3 holds the one
    ''' string given, the others an empty one), 8 TABL, 9 a packed image, 10 a last unknown block.
    ''' </summary>
    Private Shared Function Archive(ParamArray text() As Integer) As Byte()
        ' Two 5x2 glyphs at 2 bits a pixel, each stored as 3 - pixel; glyph 1's top row is 0 1 2 3 2.
        Dim font = New Data().Zeros(12).W(2, 5, 2, 0).W(0, &H1F, &H3E0, &H7C00).W(&HFFFF, &HFFFF, &HE440, &HFFFF)
        ' Champion 0 is named by TABL entries 0 1 2 1 0 0, with health 500; the others are empty.
        Dim plrd = New Data().B(0, 1, 2, 1, 0, 0).W(500).Zeros(56 + 19 * 64)
        ' Entries starting with 00 give the second byte as the key.
        Dim tabl = New Data().W(&H41, &H42, &HE101).Zeros(432 - 6)
        Dim titl = New Data().S("pp").W(2, 1).Zeros(10).W(&H1F).Zeros(8).W(&H7C00).Zeros(10).B(&H5A).W(0)
        Dim blocks = {("FONT", font), ("PLRD", plrd), ("ZZZ1", New Data().B(1, 2, 3)), ("TEXT", New Data().W(1, 4).B(text)),
            ("TEXT", New Data().W(1, 4).B(0)), ("TEXT", New Data().W(1, 4).B(0)), ("TEXT", New Data().W(1, 4).B(0)), ("TEXT", New Data().W(1, 4).B(0)),
            ("TABL", tabl), ("TITL", titl), ("ZZZ9", New Data().B(9, 8, 7, 255))}

        Dim offset = 12 + 12 * (blocks.Length + 1)
        Dim header As New Data()
        For Each block In blocks
            header.S(block.Item1).D(block.Item2.Bytes.Count, offset)
            offset += 8 + block.Item2.Bytes.Count
        Next
        Dim result = New Data().S("RES*").D(offset).W(blocks.Length, 0)
        result.Add(header.S("END ").D(0, offset))
        For Each block In blocks
            result.S(block.Item1).D(block.Item2.Bytes.Count).Add(block.Item2)
        Next
        Return result.ToArray()
    End Function

    <Fact>
    Public Sub ArchiveDecodesEveryBlockThroughTheCharacterTables()
        ' The table's last row ends with a lone CR.
        Dim tables As New Dictionary(Of String, String) From {
            {"RLOWFIX.BIN-Fonts-UTF8.txt", "Font" & vbTab & "Glyph" & vbTab & "Code" & vbTab & "Text" & vbCrLf &
                "0" & vbTab & "0" & vbTab & "41" & vbTab & "A" & vbCrLf & "0" & vbTab & "1" & vbTab & "42" & vbTab & "B" & vbCrLf &
                "2" & vbTab & "2" & vbTab & "E101" & vbTab & "é" & vbCr}}
        Dim run As New Run(New Dictionary(Of String, Byte()) From {{"RLOWFIX.BIN", Archive(&H41, &H42, &HE1, 1, 0)}}, tables)
        Const folder = "RLOWFIX.BIN - Decoded/"

        Assert.Equal(0, run.ExitCode)
        Dim glyph = run.Image(folder & "FONT0-001.bmp")
        ' Five pixels at 4 bits: the fifth shares its byte with the row's padding.
        Assert.Equal({0, 1, 2, 3, 2, 0}, {glyph.Pixel(0, 0), glyph.Pixel(1, 0), glyph.Pixel(2, 0), glyph.Pixel(3, 0), glyph.Pixel(4, 0), glyph.Pixel(4, 1)})
        Dim text = run.Lines(folder & "TEXT3.htm")
        Assert.Contains("<p><img src=""FONT0-000.bmp"" /><img src=""FONT0-001.bmp"" /><img src=""FONT2-002.bmp"" />{End}", text)
        Assert.Contains("<p>ABé{End}", text)
        Dim champions = String.Join(vbLf, run.Lines(folder & "PLRD8 (Champion descriptors).htm"))
        Assert.Contains("<td>ABéBAA</td>" & vbLf & "<td>500</td>", champions)
        Dim image = run.Image(folder & "Item 9-TITL 41.bmp")
        Assert.Equal({5, 10, &HFF0000, &HFF}, {image.Pixel(0, 0), image.Pixel(1, 0), image.Colour(5), image.Colour(10)})
        Assert.Equal({1, 2, 3}, run.Bytes(folder & "Item 2-ZZZ1 3.bin"))
        Assert.Equal({9, 8, 7, 255}, run.Bytes(folder & "Item 10-ZZZ9 4.bin"))
    End Sub

    <Fact>
    Public Sub TextTokensAreControlCodesOrCharactersShownAsHexWithoutTables()
        Dim run As New Run(New Dictionary(Of String, Byte()) From {{"RLOWFIX.BIN", Archive(
            3, 0, 2, &H41, 3, 3, 3, 6, 0, &H10, 0, &H20, 3, 9, 0, 1, 0, 2, 0, 3, 0, 4, 3, 8, 0, 7, &HE2, 5, 0)}})

        Dim text = String.Join(vbLf, run.Lines("RLOWFIX.BIN - Decoded/TEXT3.htm"))
        Assert.Contains("<p>{Set color Yellow}" & vbLf & "[41]<br>" & vbLf &
            "{Move Cursor To X=16, Y=32}{Set Box X1=1, Y1=2, X2=3, Y2=4}[03080007][E205]{End}" & vbLf & "</p>", text)
    End Sub

End Class
