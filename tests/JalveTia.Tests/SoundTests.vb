Public Class SoundTests

    <Fact>
    Public Sub ToneBankGivesWavsThenPaddingAndRawBlocks()
        ' Two records: a tone bank (DataID 0, ID 3) of 92 bytes, then a DataID 1 block of 3 bytes.
        Dim map = New Data().B(3, 0).W(0).B(0, 0).W(92).B(&H12, 0).W(0).B(0, 0).W(3).B(&HFF)
        ' Offset table of 6 words (four empty entries), two voices of one layer, then the samples:
        ' voice 4 is 8-bit at 84 with 3 samples, voice 5 16-bit at 88 with 2.
        Dim sal = New Data().W(12, 12, 12, 12, 12, 0) _
            .B(0, 0, 0, 0, 0, 0, 0, &H10, 0, 84, 0, 0, 0, 2).Zeros(22) _
            .B(0, 0, 0, 0, 0, 0, 0, 0, 0, 88, 0, 0, 0, 1).Zeros(22) _
            .B(0, &H7F, &H80, 0, &H12, &H34, &HFE, &HDC).B(Enumerable.Repeat(&HAA, 2752).ToArray()).B(7, 8, 9)
        Dim run As New Run(New Dictionary(Of String, Byte()) From {{"SNDLEV01.MAP", map.ToArray()}, {"SNDLEV01.SAL", sal.ToArray()}})
        Const folder = "SNDLEV01.SAL - Decoded/SALPart"

        Dim wav = run.Bytes(folder & "0DataID0IDNumber3Sound4BPS8.wav")
        Assert.Equal("RIFF", Text.Encoding.ASCII.GetString(wav, 0, 4))
        Assert.Equal({39, 16, 11025, 11025, 3}, {BitConverter.ToInt32(wav, 4), BitConverter.ToInt32(wav, 16), BitConverter.ToInt32(wav, 24), BitConverter.ToInt32(wav, 28), BitConverter.ToInt32(wav, 40)})
        Assert.Equal({1, 1, 1, 8}, {BitConverter.ToInt16(wav, 20), BitConverter.ToInt16(wav, 22), BitConverter.ToInt16(wav, 32), BitConverter.ToInt16(wav, 34)})
        ' Signed samples become unsigned.
        Assert.Equal({&H80, &HFF, 0}, wav.Skip(44).ToArray())
        wav = run.Bytes(folder & "0DataID0IDNumber3Sound5BPS16.wav")
        Assert.Equal({40, 22050, 4}, {BitConverter.ToInt32(wav, 4), BitConverter.ToInt32(wav, 28), BitConverter.ToInt32(wav, 40)})
        Assert.Equal({2, 16}, {BitConverter.ToInt16(wav, 32), BitConverter.ToInt16(wav, 34)})
        ' Big-endian samples become little-endian.
        Assert.Equal({&H34, &H12, &HDC, &HFE}, wav.Skip(44).ToArray())
        Assert.Equal(Enumerable.Repeat(CByte(&HAA), 2752), run.Bytes(folder & "0PaddingAfterFirstEntry.bin"))
        Assert.Equal({7, 8, 9}, run.Bytes(folder & "1DataID1IDNumber2.bin"))
    End Sub

    <Fact>
    Public Sub ShortSalGivesThePaddingBytesLeft()
        ' One DataID 1 block of 3 bytes, then only 2 of the 2752 padding bytes.
        Dim map = New Data().B(&H12, 0).W(0).B(0, 0).W(3).B(&HFF)
        Dim run As New Run(New Dictionary(Of String, Byte()) From {{"SNDLEV02.MAP", map.ToArray()}, {"SNDLEV02.SAL", New Byte() {1, 2, 3, 4, 5}}})
        Const folder = "SNDLEV02.SAL - Decoded/SALPart"

        Assert.Equal(0, run.ExitCode)
        Assert.Equal({1, 2, 3}, run.Bytes(folder & "0DataID1IDNumber2.bin"))
        Assert.Equal({4, 5}, run.Bytes(folder & "0PaddingAfterFirstEntry.bin"))
    End Sub

End Class
