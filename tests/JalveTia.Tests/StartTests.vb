''' <summary>
''' Runs JalveTia.exe end to end through Run. With no arguments it should print only the usage line.
''' Over a folder it should decode only the files it recognises, so NBG3.BIN becomes a 4-bit BMP
''' while notes.txt gets no dump. A file that fails should give a nonzero exit code yet leave the
''' earlier file's dump complete.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub NoArgumentsGivesTheUsageLine()
        Dim run As New Run(New Dictionary(Of String, Byte()), arguments:="")
        Assert.Equal("Usage: JalveTia.exe <source folder> <output folder>", run.Output.Trim())
    End Sub

    <Fact>
    Public Sub RunOverAFolderDecodesTheFilesItKnows()
        ' 224 tiles of 8x8 at 4 bits: tile 0 row 0 holds 0 1 2 3 4 5 6 7, tile 1 row 2 starts with F 3.
        Dim nbg3 = New Data().B(&H1, &H23, &H45, &H67).Zeros(32 + 8 - 4).B(&HF3).Zeros(7168 - 41).ToArray()
        Dim run As New Run(New Dictionary(Of String, Byte()) From {{"NBG3.BIN", nbg3}, {"notes.txt", New Data().S("PX").ToArray()}})

        Assert.Equal("NBG3.BIN", run.Output.Trim())
        Dim image = run.Image("NBG3.BIN - Decoded/NBG3.BIN.bmp")
        ' 7168 bytes at 32 bytes per 4-bit tile give 224 tiles, stacked in one column: 224 × 8 =
        ' 1792 rows.
        Assert.Equal({8, 1792, 4}, {image.Width, image.Height, image.BitDepth})
        For x = 0 To 7
            Assert.Equal(x, image.Pixel(x, 0))
        Next
        ' Tile 1 row 2 is image row 8 + 2 = 10; its byte F3 at offset 40 gives pixels 15 then 3,
        ' high nibble first.
        Assert.Equal({15, 3, 0}, {image.Pixel(0, 10), image.Pixel(1, 10), image.Pixel(2, 10)})
        Assert.Equal(&HF6FFFF, image.Colour(3))
        Assert.False(run.Exists("notes.txt - Decoded/zzzz Dump.txt"))
        Assert.False(run.Exists("CommonReport.txt") OrElse run.Exists("Structure1A.txt"))
    End Sub

    <Fact>
    Public Sub AFileThatFailsLeavesTheEarlierDumpsComplete()
        Dim valid = MnsTests.Mns()
        Dim run As New Run(New Dictionary(Of String, Byte()) From {{"A.MNS", valid}, {"B.MNS", valid.Take(60).ToArray()}})

        Assert.NotEqual(0, run.ExitCode)
        ' The file ends with CRLF, so the split's last element is empty; Length - 2 is the last
        ' row, and Length - 3 the one before.
        Dim dump = run.Lines("A.MNS - Decoded/zzzz Dump.txt")
        ' The second record's row, the last but one written.
        Assert.Equal(String.Join(vbTab, "0", "0", "0", "1", "2", "0", "0", "0", "0", "0", ""), dump(dump.Length - 3))
    End Sub

End Class
