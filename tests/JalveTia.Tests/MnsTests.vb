''' <summary>
''' Builds an MNS file with two TEXT image records and checks that its header dwords print unsigned
''' and that its images decode at 24 bits.
''' </summary>
Public Class MnsTests

    ''' <summary>Two TEXT records, 2x1 and 1x2, then the extra row the decoder reads.</summary>
    Public Shared Function Mns() As Byte()
        Return New Data().S("MNS ").D(0, &HCAFE0044L, 0, 0, 0, 0, 0, 0, 44, 0) _
            .S("TEXT").D(0, 2, 0, 0, 0, 0, 0, 0) _
            .W(0, 0, 0, 2, 1, 0, 0, 0, 0, 0).W(0, 0, 0, 1, 2, 0, 0, 0, 0, 0).Zeros(20) _
            .W(&H1F, &H7C00).W(&H3E0, &H10).ToArray()
    End Function

    <Fact>
    Public Sub TextImagesAre24BitAndDwordsKeepTheirFullValue()
        Dim run As New Run(New Dictionary(Of String, Byte()) From {{"X.MNS", Mns()}})

        ' &HCAFE0044 is above the Int32 range, so it must print as 3405643844 and not as a
        ' negative number.
        Assert.Contains("Dword1: 3405643844", run.Lines("X.MNS - Decoded/zzzz Dump.txt"))
        Dim first = run.Image("X.MNS - Decoded/TEXTImage 0.bmp")
        Assert.Equal({2, 1, 24}, {first.Width, first.Height, first.BitDepth})
        Assert.Equal({&HFF0000, &HFF}, {first.Pixel(0, 0), first.Pixel(1, 0)})
        Dim second = run.Image("X.MNS - Decoded/TEXTImage 1.bmp")
        ' The second image's lower pixel &H10 is red 16 of 31, expected as &H83, which is 131.
        Assert.Equal({&HFF00, &H830000}, {second.Pixel(0, 0), second.Pixel(0, 1)})
        ' Rows of 3 and 6 bytes are padded to 4 and 8.
        Assert.Equal({62, 62}, {first.Data.Length, second.Data.Length})
    End Sub

End Class
