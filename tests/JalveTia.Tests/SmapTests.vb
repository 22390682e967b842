Public Class SmapTests

    <Fact>
    Public Sub PointersPickTilesByBits1To13AndFlipByBits14And15()
        ' Four tiles: 0 blank, 1 with 1 2 3 in three corners, 2 blank, 3 all 9. Cells 0 to 4 of the
        ' top row point at tile 1, tile 3 (odd pointers 3 and 7), and tile 1 flipped left-right,
        ' upside down and both.
        Dim smap = New Data().S("SMAP").D(0, 640, 12160, 0, 0, 0, 256).W(3, 7, &H4002, &H8002, &HC002).Zeros(12160 - 10) _
            .W(0, &H1F).Zeros(508).Zeros(64).B(1).Zeros(6).B(2).Zeros(48).B(3).Zeros(7).Zeros(64).B(Enumerable.Repeat(9, 64).ToArray())
        Dim run As New Run(New Dictionary(Of String, Byte()) From {{"SMAP01.BIN", smap.ToArray()}})

        Dim image = run.Image("SMAPxxBIN - Decoded/SMAP01.BIN.bmp")
        Assert.Equal({640, 608, 8}, {image.Width, image.Height, image.BitDepth})
        Assert.Equal({1, 2, 3}, {image.Pixel(0, 0), image.Pixel(7, 0), image.Pixel(0, 7)})
        Assert.Equal({9, 9}, {image.Pixel(8, 0), image.Pixel(15, 7)})
        Assert.Equal({1, 2, 3}, {image.Pixel(23, 0), image.Pixel(16, 0), image.Pixel(23, 7)})
        Assert.Equal({1, 2, 3}, {image.Pixel(24, 7), image.Pixel(31, 7), image.Pixel(24, 0)})
        Assert.Equal({1, 2, 3}, {image.Pixel(39, 7), image.Pixel(32, 7), image.Pixel(39, 0)})
        Assert.Equal({0, &HFF0000}, {image.Pixel(639, 607), image.Colour(1)})
    End Sub

End Class
