''' <summary>
''' Builds small input files byte by byte with Data, runs the program over them through Run, and
''' checks the bitmaps, dumps and binary sections it writes. Each test lays out header, palette and
''' pixel bytes in the order its decoder reads them, so a miscounted field shifts every later value
''' and shows up as a wrong pixel or colour.
''' </summary>
Public Class ImageTests

    <Fact>
    Public Sub RawFileGivesItsPPAndppImages()
        ' A 3x2 image at 8 bits with 256 colours, then a 4x2 one at 4 bits with 16.
        Dim images = New Data().S("PP").W(3, 2).W(0, &H1F).Zeros(508).B(1, 0, 2, 0, 3, 1) _
            .S("pp").W(4, 2).W(0, 0, &H7C00).Zeros(26).B(&H20, 0, 0, &H2)
        ' PPZ, cut short after its width, stops the run; PPICS's dump must be complete all the same.
        Dim run As New Run(New Dictionary(Of String, Byte()) From {{"PICTURES.DAT", New Data().S("Pp").ToArray()}, {"PPICS", images.ToArray()}, {"PPZ", New Data().S("PP").W(3).ToArray()}})
        Const folder = "PPICS - Decoded/"

        Dim first = run.Image(folder & "Item 0.bmp")
        ' Palette entry 1 is &H1F, which comes out as &HFF0000. The six pixel bytes fill rows of
        ' three, so row 1 is 0 3 1 and Pixel(1, 1) is 3.
        Assert.Equal({8, 1, 2, 3, 1, &HFF0000}, {first.BitDepth, first.Pixel(0, 0), first.Pixel(2, 0), first.Pixel(1, 1), first.Pixel(2, 1), first.Colour(1)})
        ' Rows of 3 bytes are padded to 4.
        Assert.Equal(54 + 1024 + 8, first.Data.Length)
        Dim second = run.Image(folder & "Item 1.bmp")
        ' Each 4-bit byte holds two pixels, high nibble first. &H20 gives 2 then 0, and the last
        ' byte &H02 gives 0 at (2, 1) then 2 at (3, 1).
        Assert.Equal({4, 2, 0, 2, &HFF}, {second.BitDepth, second.Pixel(0, 0), second.Pixel(1, 0), second.Pixel(3, 1), second.Colour(2)})
        Assert.Contains("Image dimensions: 4x2", run.Lines(folder & "zzzz Dump.txt"))
        ' PICTURES.DAT, holding only a two-character tag, must leave no dump behind.
        Assert.False(run.Exists("PICTURES.DAT - Decoded/zzzz Dump.txt"))
    End Sub

    <Fact>
    Public Sub StabgGivesTilemapsOfSheetTiles()
        ' Two tilemaps: 2x1 of tile 1 then tile 1 flipped left-right, and 1x2 of tile 3 (an odd
        ' entry) then tile 0. The palette is little-endian.
        Dim stabg = New Data().S("STBG").D(0, 0, 27, 0, 0, 0, 0).D(48, 56, 0).W(2, 1, 2, &H4002, 1, 2, 7, 0) _
            .B(0, 0, &H1F, 0, 0, &H7C).Zeros(506).Zeros(64).B(1).Zeros(6).B(2).Zeros(56).Zeros(64).B(Enumerable.Repeat(9, 64).ToArray()).Zeros(787 * 64)
        Dim run As New Run(New Dictionary(Of String, Byte()) From {{"STABG.BIN", stabg.ToArray()}})
        Const folder = "STABG.BIN - Decoded/"

        Dim first = run.Image(folder & "Item 0.bmp")
        ' Entries 2 and &H4002 both halve to tile 1, and the second also carries bit 14. Tile 1's
        ' pixels 1 and 2 at columns 0 and 7 therefore reappear swapped at columns 8 and 15.
        Assert.Equal({16, 8, 1, 2, 2, 1}, {first.Width, first.Height, first.Pixel(0, 0), first.Pixel(7, 0), first.Pixel(8, 0), first.Pixel(15, 0)})
        Assert.Equal({&HFF0000, &HFF}, {first.Colour(1), first.Colour(2)})
        Dim second = run.Image(folder & "Item 1.bmp")
        ' Entry 7 halves to tile 3, which is all 9s, and entry 0 below it gives tile 0 from row 8.
        Assert.Equal({8, 16, 9, 0}, {second.Width, second.Height, second.Pixel(7, 7), second.Pixel(0, 8)})
    End Sub

    <Fact>
    Public Sub ItemGivesItsTableAndInventoryAndFloorImages()
        ' Item 0 is food with its inventory image through association row 0 (palette 1, image 5).
        Dim item = New Data().Zeros(2048).B(7, 2, 1, 2, 3, 4, 5, 6, 30, 9, 10, 11, 12, 13, 14, 15, 16, 17, 18, 19) _
            .W(0, &HFFFF, 22, 23, 24, 25, 26, 0, 50).B(29, 30).Zeros(242 * 40).Zeros(520) _
            .W(0, &H1F).Zeros(28).W(0, &H7C00).Zeros(28).Zeros(6 * 32).B(1, 5).Zeros(510) _
            .Zeros(5 * 128).B(&H12).Zeros(127).Zeros(217 * 128).Zeros(&H580)
        ' Floor images: all 2x1 through the palette of definition 0, at 2232 and (from 1 on) 2233.
        item.W(0, 0, 0, 2, 1, 0).D(2232, 2200)
        ' Definitions 1 to 109 repeat one layout, so 110 definitions follow in all, counting
        ' definition 0.
        For definition = 1 To 109
            item.W(0, 0, 0, 2, 1, 0).D(2233, 0)
        Next
        item.W(0, 0, 0, &H3E0).Zeros(24).B(&H31, &H13).Zeros(51616 - 34).Zeros(1480).B(1, 2, 3).Zeros(629)
        Dim run As New Run(New Dictionary(Of String, Byte()) From {{"ITEM.IBS", item.ToArray()}})
        Const folder = "ITEM.IBS - Decoded/"

        ' The dump shows the type 2 as "2 Food", &HFFFF as "-" and the last word 50 as "Food
        ' value: 50". The raw 30 appears as 3.
        Assert.Contains(String.Join(vbTab, "7", "2 Food", "1", "2", "3", "4", "5", "6", "3", "9", "10", "11", "12", "13", "14", "15", "16", "17", "18", "19",
            "Image005.bmp", "-", "22", "23", "24", "25", "26", "0", "Food value: 50", "29", "30", ""), run.Lines(folder & "zzzz Dump.txt"))
        Dim inventory = run.Image(folder & "Image005.bmp")
        Assert.Equal({1, 2, &HFF}, {inventory.Pixel(0, 0), inventory.Pixel(1, 0), inventory.Colour(1)})
        Assert.Equal(&HFF0000, run.Image(folder & "Image000.bmp").Colour(1))
        Dim floor = run.Image(folder & "Image223.bmp")
        Assert.Equal({3, 1, &HFF00}, {floor.Pixel(0, 0), floor.Pixel(1, 0), floor.Colour(3)})
        Assert.Equal({1, 3}, {run.Image(folder & "Image331.bmp").Pixel(0, 0), run.Image(folder & "Image331.bmp").Pixel(1, 0)})
        Assert.Equal(New Byte() {1, 2, 3, 0}, run.Bytes(folder & "LastSection.bin").Take(4).ToArray())
        ' The trailing B(1, 2, 3) and 629 zeros make 632 bytes, all of which are expected in
        ' LastSection.bin.
        Assert.Equal(632, run.Bytes(folder & "LastSection.bin").Length)
    End Sub

    <Fact>
    Public Sub Font256GivesTilesAndTheirSheet()
        ' 242 tiles of 8x8 at 8 bits: each tile's first pixel is its number, its last 255.
        Dim font = New Data().S("FONT256.S2D     ").Zeros(240).Zeros(32).D(&H110000).W(0).Zeros(10).Zeros(8192 + 16)
        For number = 0 To 241
            font.B(number).Zeros(62).B(255)
        Next
        font.W(0, 256).Zeros(12).W(0, &H3E0).Zeros(508).Zeros(484)
        Dim run As New Run(New Dictionary(Of String, Byte()) From {{"FONT256.S2D", font.ToArray()}})
        Const folder = "FONT256.S2D - Decoded/"

        Dim dump = run.Lines(folder & "zzzz Dump.txt")
        Assert.Contains(vbTab & vbTab & "Character size: 2x2 cell", dump)
        Assert.Contains(vbTab & vbTab & "Number of character colors: 256 colors", dump)
        ' Tile files drop the dot from the source name and number the tiles with three digits.
        Dim tile = run.Image(folder & "FONT256S2D-007.bmp")
        Assert.Equal({7, 255, &HFF00}, {tile.Pixel(0, 0), tile.Pixel(7, 7), tile.Colour(1)})
        Dim sheet = run.Image(folder & "FONT256.S2D.bmp")
        ' The sheet stacks all 242 tiles in one 8-pixel column, 242 times 8 = 1936 rows high, so
        ' tile 241 starts at row 1928.
        Assert.Equal({8, 1936, 241, 255}, {sheet.Width, sheet.Height, sheet.Pixel(0, 1928), sheet.Pixel(7, 1935)})
    End Sub

End Class
