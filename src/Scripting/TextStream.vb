Namespace Scripting

Enum IOMode
    ForReading = 1
    ForWriting = 2
    ForAppending = 8
End Enum

Friend Class FileSystemObject

    Const ForReading As Integer = 1
    Const ForWriting As Integer = 2
    Const ForAppending As Integer = 8

    Function FileExists(ByVal fp) As Boolean
        Return System.IO.File.Exists(fp)
    End Function

    Function OpenTextFile(ByVal filename, Optional ByVal mode = 1, Optional ByVal newfile = False) As TextStream
        Select Case mode
            Case ForReading
                If newfile AndAlso Not FileExists(filename) Then System.IO.File.Create(filename).Close()
                Return New TextStream(System.IO.File.OpenRead(filename))
            Case ForWriting
                ' With or without newfile, Create makes the file or empties an existing one, so no
                ' bytes of its old content stay.
                Return New TextStream(System.IO.File.Create(filename))
            ' ForAppending and any other mode are rejected.
            Case Else
                Throw New System.NotSupportedException()
        End Select
    End Function

    Function FolderExists(ByVal dir) As Boolean
        Return System.IO.Directory.Exists(dir)
    End Function

    Sub CreateFolder(ByVal dir)
        System.IO.Directory.CreateDirectory(dir)
    End Sub


End Class

Class TextStream

    Private fs As System.IO.Stream
    Private br As System.IO.BinaryReader

    Sub New(ByVal fs As System.IO.Stream)
        Me.fs = fs
        br = New System.IO.BinaryReader(fs)
    End Sub

    ''' <summary>
    ''' Each byte becomes the char with the same code, so byte 233 reads as "é". Near the end of
    ''' the file only the bytes left are read.
    ''' </summary>
    Function Read(ByVal characters) As String
        Dim c(characters - 1) As Char
        Dim d() As Byte = br.ReadBytes(characters)
        For i As Object = 0 To d.Length - 1
            c(i) = ChrW(d(i))
        Next
        Return New String(c, 0, d.Length)
    End Function

    ''' <summary>
    ''' Accepts CRLF, LF or CR line endings, and end of stream ends the last line.
    ''' </summary>
    Function ReadLine() As String
        Dim l As String = ""
        Do
            Dim i As Integer = fs.ReadByte()
            If i = 13 Then
                i = fs.ReadByte()
                If i = 10 Then
                    Exit Do
                Else
                    ' A lone CR ends the line too, and stepping back one byte keeps the following
                    ' character for the next read; a CR at the end of the stream has none.
                    If i <> -1 Then fs.Seek(-1, System.IO.SeekOrigin.Current)
                    Exit Do
                End If
            ElseIf i = 10 OrElse i = -1 Then
                Exit Do
            Else
                l &= ChrW(i)
            End If
        Loop
        Return l
    End Function

    Sub Close()
        fs.Close()
    End Sub

    Function AtEndOfStream() As Boolean
        Return fs.Position >= fs.Length
    End Function

    ''' <summary>
    ''' Writes one byte per char, so only codes 0–255 round-trip with Read; a char above 255 is
    ''' written as "?".
    ''' </summary>
    Sub Write(ByVal s As String)
        Dim l As Integer = Len(s) - 1
        Dim b(l) As Byte
        For i As Object = 0 To l
            b(i) = If(AscW(s.Chars(i)) > 255, AscW("?"), AscW(s.Chars(i)))
        Next
        fs.Write(b, 0, b.Length)
    End Sub

    Sub WriteLine(Optional ByVal s = "")
        Write(CStr(s) & vbCrLf)
    End Sub

End Class

Class Dictionary
    Implements System.Collections.IEnumerable
    Private dict As New SortedList

    ''' <summary>
    ''' Assigning through the indexer means a duplicate key replaces its value instead of throwing.
    ''' </summary>
    Sub Add(ByVal k, ByVal v)
        dict(k) = v
    End Sub

    Function Count() As Integer
        Return dict.Count
    End Function

    Default Property Item(ByVal k)
        Get
            Return dict(k)
        End Get
        Set(ByVal value)
            dict(k) = value
        End Set
    End Property

    Function Exists(ByVal k) As Boolean
        Return dict.ContainsKey(k)
    End Function

    ''' <summary>
    ''' Yields keys only, in sorted order.
    ''' </summary>
    Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return dict.Keys.GetEnumerator
    End Function

End Class

End Namespace
