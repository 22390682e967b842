Public Class Prs3Tests

    ''' <summary>MENU.BPK: item 0 (4x50 raw), then one PRS3 image per entry, then the palette.</summary>
    Private Shared Function Menu(ParamArray images() As (Width As Integer, Height As Integer, Packed As Prs3)) As Byte()
        Dim sizes = {208}.Concat(images.Select(Function(image) 8 + image.Packed.ToData().Bytes.Count)).ToArray()
        Dim result = New Data().S("BPK ").D(0, 0).S("ITM1").D(sizes.Sum() + 668, sizes.Length)
        Dim offset = 0
        For Each size In sizes
            result.D(offset)
            offset += size
        Next
        result.D(0).Zeros(8).B(0, 1, 3, 0).Zeros(196)
        For Each image In images
            result.W(image.Width, image.Height).D(0).Add(image.Packed.ToData())
        Next
        Return result.Zeros(12).W(0, &H1F, &H3E0).Zeros(506).ToArray()
    End Function

    <Fact>
    Public Sub MenuGivesItemZeroAndItsPackedImages()
        Dim run As New Run(New Dictionary(Of String, Byte()) From {{"MENU.BPK", Menu(
            (3, 3, New Prs3().Literal(1, 2, 0, 0, 0, 0, 0, 0, 2)),
            (4, 4, New Prs3().Literal(Enumerable.Repeat(2, 16).ToArray())))}})
        Const folder = "MENU.BPK - Decoded/"

        Dim item = run.Image(folder & "Item 0.bmp")
        Assert.Equal({4, 50, 1, 3, &HD7D7D7, &HFFFFFF}, {item.Width, item.Height, item.Pixel(1, 0), item.Pixel(2, 0), item.Colour(1), item.Colour(3)})
        Dim first = run.Image(folder & "PRS3Item1.bmp")
        Assert.Equal({1, 2, 2, &HFF0000}, {first.Pixel(0, 0), first.Pixel(1, 0), first.Pixel(2, 2), first.Colour(1)})
        Assert.Equal({2, &HFF00}, {run.Image(folder & "PRS3Item2.bmp").Pixel(3, 3), first.Colour(2)})
        ' Bytes 16 and 17 of the packed data, the flag byte and the first literal, in binary.
        Assert.Contains(vbTab & "11111111" & vbTab & "00000001" & vbTab, run.Lines(folder & "zzzz Dump.txt").First(Function(line) line.StartsWith("Image #1")))
    End Sub

    <Fact>
    Public Sub Prs3CopiesFromEarlierOutputWithinA4096ByteWindow()
        ' Literals; a copy of position 1 and one from before the start (zeros), both stored at
        ' 4060 and up; a copy of position 18, stored as 0; then, past 4114, that same stored 0
        ' reaches position 4114 instead.
        Dim filler = Enumerable.Repeat(1, 4114 - 24).ToArray()
        Dim packed = New Prs3().Literal(1, 2, 3, 4).Copy(1, 3).Copy(-18, 3).Literal(9, 9, 9, 9, 9, 9, 9, 9, 5, 6, 7) _
            .Copy(18, 3).Literal(filler).Literal(7, 8, 9).Copy(4114, 3)
        Dim run As New Run(New Dictionary(Of String, Byte()) From {{"MENU.BPK", Menu((40, 103, packed))}})

        Dim image = run.Image("MENU.BPK - Decoded/PRS3Item1.bmp")
        Assert.Equal({1, 2, 3, 4, 2, 3, 4, 0, 0, 0}, Enumerable.Range(0, 10).Select(Function(x) image.Pixel(x, 0)))
        Assert.Equal({5, 6, 7, 5, 6, 7}, Enumerable.Range(18, 6).Select(Function(x) image.Pixel(x, 0)))
        Assert.Equal({7, 8, 9, 7, 8, 9}, Enumerable.Range(34, 6).Select(Function(x) image.Pixel(x, 102)))
    End Sub

    <Fact>
    Public Sub FaceGivesTwentyFacesOfTiles()
        ' 20 items of a 64-colour palette and a 56x56 image in 8x8 tiles: tile 0 holds the item's
        ' number, the other tiles zeros.
        Dim items = Enumerable.Range(0, 20).Select(Function(number) New Data().W(0, &H7C00).Zeros(124) _
            .Add(New Prs3().Literal(number).Copy(0, 18).Copy(0, 18).Copy(0, 18).Copy(0, 9).Zeros(3136 - 64).ToData())).ToArray()
        Dim face = New Data().S("FACE").D(56 + items.Sum(Function(item) item.Bytes.Count)).W(20, 0).D(&HCAFEBABEL)
        Dim offset = 56
        For Each item In items
            face.W(offset)
            offset += item.Bytes.Count
        Next
        For Each item In items
            face.Add(item)
        Next
        Dim run As New Run(New Dictionary(Of String, Byte()) From {{"FACE.BIN", face.ToArray()}})

        Dim image = run.Image("FACE.BIN - Decoded/ChampionFace19.bmp")
        Assert.Equal({56, 56, 19, 19, 0, 0, &HFF}, {image.Width, image.Height, image.Pixel(0, 0), image.Pixel(7, 7), image.Pixel(8, 0), image.Pixel(0, 8), image.Colour(1)})
        Assert.Equal(7, run.Image("FACE.BIN - Decoded/ChampionFace7.bmp").Pixel(3, 3))
    End Sub

    <Fact>
    Public Sub DmGivesOneImageOf4BitTiles()
        ' Tiles of 8x8 at 4 bits, 16 a row: tile 0 starts with 1 2, tile 1 with 3 4.
        Dim packed = New Prs3().Literal(&H12).Zeros(31).Literal(&H34).Zeros(4045).Copy(1, 18).ToData()
        Dim dm = New Data().Zeros(231636).W(0, &H1F).Zeros(28).Add(packed).Zeros(1013 - packed.Bytes.Count)
        Dim run As New Run(New Dictionary(Of String, Byte()) From {{"DM.BIN", dm.ToArray()}})

        Dim image = run.Image("DM.BIN - Decoded/PRS3Image.bmp")
        Assert.Equal({128, 64, 1, 2, 3, 4, 0, &HFF0000}, {image.Width, image.Height, image.Pixel(0, 0), image.Pixel(1, 0), image.Pixel(8, 0), image.Pixel(9, 0), image.Pixel(0, 1), image.Colour(1)})
    End Sub

End Class
