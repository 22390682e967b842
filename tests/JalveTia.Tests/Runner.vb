Imports System.Diagnostics

''' <summary>
''' One run of JalveTia.exe as a user starts it, "mono JalveTia.exe in out", from a folder of its
''' own, so that the character tables beside each copy of the exe stay apart.
''' </summary>
Public Class Run
    Public ReadOnly Folder As String
    Public ReadOnly Output As String
    Public ReadOnly Errors As String
    Public ReadOnly ExitCode As Integer

    Public Sub New(inputs As Dictionary(Of String, Byte()), Optional tables As Dictionary(Of String, String) = Nothing, Optional arguments As String = "in out")
        Folder = Path.Combine(Path.GetTempPath(), "JalveTia-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(Folder, "in"))
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "JalveTia.exe"), Path.Combine(Folder, "JalveTia.exe"))
        For Each pair In inputs
            File.WriteAllBytes(Path.Combine(Folder, "in", pair.Key), pair.Value)
        Next
        If tables IsNot Nothing Then
            For Each pair In tables
                File.WriteAllText(Path.Combine(Folder, pair.Key), pair.Value)
            Next
        End If
        Dim info As New ProcessStartInfo("mono", "JalveTia.exe " & arguments) With {
            .WorkingDirectory = Folder, .UseShellExecute = False,
            .RedirectStandardOutput = True, .RedirectStandardError = True}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using process = System.Diagnostics.Process.Start(info)
            Dim errorText = process.StandardError.ReadToEndAsync()
            Output = process.StandardOutput.ReadToEnd()
            process.WaitForExit()
            Errors = errorText.Result
            ExitCode = process.ExitCode
        End Using
    End Sub

    Public Function Exists(name As String) As Boolean
        Return File.Exists(Path.Combine(Folder, "out", name))
    End Function

    Public Function Bytes(name As String) As Byte()
        Return File.ReadAllBytes(Path.Combine(Folder, "out", name))
    End Function

    ''' <summary>The file's lines, read as UTF-8.</summary>
    Public Function Lines(name As String) As String()
        Return File.ReadAllText(Path.Combine(Folder, "out", name)).Split({vbCrLf}, StringSplitOptions.None)
    End Function

    Public Function Image(name As String) As Bmp
        Return New Bmp(Bytes(name))
    End Function
End Class

''' <summary>Big-endian input bytes.</summary>
Public Class Data
    Public ReadOnly Bytes As New List(Of Byte)

    Public Function B(ParamArray values() As Integer) As Data
        For Each value In values
            Bytes.Add(CByte(value And 255))
        Next
        Return Me
    End Function

    Public Function W(ParamArray values() As Integer) As Data
        For Each value In values
            B(value >> 8, value)
        Next
        Return Me
    End Function

    Public Function D(ParamArray values() As Long) As Data
        For Each value In values
            B(CInt(value >> 24 And 255), CInt(value >> 16 And 255), CInt(value >> 8 And 255), CInt(value And 255))
        Next
        Return Me
    End Function

    Public Function S(text As String) As Data
        For Each c In text
            Bytes.Add(CByte(AscW(c)))
        Next
        Return Me
    End Function

    Public Function Zeros(count As Integer) As Data
        Return B(New Integer(count - 1) {})
    End Function

    Public Function Add(other As Data) As Data
        Bytes.AddRange(other.Bytes)
        Return Me
    End Function

    Public Function ToArray() As Byte()
        Return Bytes.ToArray()
    End Function
End Class

''' <summary>
''' PRS3 data: "PRS3" 00 00 00 01, the output and packed sizes, then groups of a flag byte (bit n
''' set: token n is a literal byte) and eight tokens.
''' </summary>
Public Class Prs3
    Private ReadOnly tokens As New List(Of Integer())
    Public Size As Integer

    Public Function Literal(ParamArray values() As Integer) As Prs3
        For Each value In values
            tokens.Add({value})
        Next
        Size += values.Length
        Return Me
    End Function

    ''' <summary>Copies 3 to 18 output bytes from position, counted from the output's start.</summary>
    Public Function Copy(position As Integer, length As Integer) As Prs3
        Dim code = (position - 18) And 4095
        tokens.Add({code And 255, (code >> 4 And &HF0) Or (length - 3)})
        Size += length
        Return Me
    End Function

    ''' <summary>Zeros, copied from before the output's start: only in the first 4078 bytes.</summary>
    Public Function Zeros(count As Integer) As Prs3
        Do While count > 0
            Dim length = If(count > 18 AndAlso count < 21, count - 3, Math.Min(count, 18))
            Copy(-18, length)
            count -= length
        Loop
        Return Me
    End Function

    Public Function ToData() As Data
        Dim packed As New Data()
        For group = 0 To tokens.Count - 1 Step 8
            Dim flags = 0
            For n = group To Math.Min(group + 7, tokens.Count - 1)
                If tokens(n).Length = 1 Then flags = flags Or 1 << (n - group)
            Next
            packed.B(flags)
            For n = group To Math.Min(group + 7, tokens.Count - 1)
                packed.B(tokens(n))
            Next
        Next
        Return New Data().S("PRS3").D(1, Size, packed.Bytes.Count).Add(packed)
    End Function
End Class

''' <summary>Reads a BMP the program wrote: rows bottom-up, each padded to four bytes.</summary>
Public Class Bmp
    Public ReadOnly Data As Byte()
    Public ReadOnly Width, Height, BitDepth As Integer

    Public Sub New(data As Byte())
        Me.Data = data
        Width = BitConverter.ToInt32(data, 18)
        Height = BitConverter.ToInt32(data, 22)
        BitDepth = BitConverter.ToInt16(data, 28)
    End Sub

    ''' <summary>The palette index, or for 24 bpp the colour as &amp;HRRGGBB.</summary>
    Public Function Pixel(x As Integer, y As Integer) As Integer
        Dim row = BitConverter.ToInt32(Data, 10) + (Height - 1 - y) * ((Width * BitDepth + 31) \ 32) * 4
        Select Case BitDepth
            Case 4
                Return If(x Mod 2 = 0, Data(row + x \ 2) >> 4, Data(row + x \ 2) And 15)
            Case 8
                Return Data(row + x)
            Case Else
                Return CInt(Data(row + 3 * x + 2)) << 16 Or CInt(Data(row + 3 * x + 1)) << 8 Or Data(row + 3 * x)
        End Select
    End Function

    ''' <summary>Palette entry as &amp;HRRGGBB.</summary>
    Public Function Colour(index As Integer) As Integer
        Return CInt(Data(56 + 4 * index)) << 16 Or CInt(Data(55 + 4 * index)) << 8 Or Data(54 + 4 * index)
    End Function
End Class
