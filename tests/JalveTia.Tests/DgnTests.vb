Public Class DgnTests

    ''' <summary>
    ''' A level: header, Structure1 of 17 units (small tables, the grid at &amp;H800), Structure2
    ''' with two descriptors (0: 2x1 at 4 bits through its own palette, 1: 1x1 at 16 bits) and
    ''' their data, then a model block of one unit holding one model of two faces.
    ''' </summary>
    Private Shared Function Dgn(number As Integer) As Byte()
        Dim level = New Data().B(0, number).Zeros(10).W(0, 17).D(0).W(0, 1).D(75).W(0, 1).D(0).Zeros(2012)
        ' Structure1: header dwords H1 (one 1A entry), H3 (grid), H4 (1C), H7 (1D), H10 (1E), H11 (1F).
        level.Zeros(8).D(0, 1, 0, &H800, &H100, 0, 0, &H140, 0, 0, &H1C0, &H240).B(number).Zeros(&H1C0 - 57).B(255).Zeros(&H800 - &H1C1)
        level.B(1).Zeros(32767)
        level.W(0, 8, 5, 2, 1, 0).D(40, 43).W(0, 0, 0, 1, 1, 0).D(41, 0)
        level.B(&H12).W(&H3E0).W(0, &H1F, &H7C00).Zeros(26).Zeros(2048 - 75)
        ' One model: 4 vertices at 48, faces at 96 (texture 1, then colour 7C00), normals at 120.
        level.D(1, 8, 0).W(4, 2).D(48, 0, 96, 120, 0, 0, 0, 0)
        level.D(0, 0, 0, 65536, 0, 0, 65536, 65536, 0, 0, 65536, 0)
        level.W(0, 1, 2, 3, 0, 1, 0, 1, 2, 3, 0, &H7C00).Zeros(2048 - 120)
        Return level.ToArray()
    End Function

    <Fact>
    Public Sub TwoLevelsGiveTexturesModelsAndMergedTables()
        Dim run As New Run(New Dictionary(Of String, Byte()) From {{"LEVEL01.DGN", Dgn(1)}, {"LEVEL02.DGN", Dgn(2)}})
        Const folder = "LEVEL02.DGN - Decoded/"

        Assert.Equal(0, run.ExitCode)
        Dim paletted = run.Image(folder & "Texture 000.bmp")
        Assert.Equal({1, 2, &HFF0000, &HFF}, {paletted.Pixel(0, 0), paletted.Pixel(1, 0), paletted.Colour(1), paletted.Colour(2)})
        Assert.Equal(&HFF00, run.Image(folder & "Texture 001.bmp").Pixel(0, 0))
        Assert.Equal(255, run.Image(folder & "Structure1B.bmp").Pixel(0, 0))
        Dim model = run.Lines(folder & "Model0.x3d")
        Assert.Contains("          <ImageTexture url='Texture 001.bmp'/>", model)
        Assert.Contains("          <Material diffuseColor='0 0 1'/>", model)
        Dim table = run.Lines("Structure1A.txt")
        Assert.StartsWith("LEVEL01.DGN" & vbTab & "0" & vbTab & "01", table(0))
        Assert.StartsWith("LEVEL02.DGN" & vbTab & "0" & vbTab & "02", table(1))
        Assert.Equal(3, run.Lines("CommonReport.txt").Length)
    End Sub

End Class
