''' <summary>
''' A BassStream section as a whole WAV file (44-byte header + PCM) for the media server: seekable,
''' so that HTTP range requests work, and always exactly Length bytes long (silence fills in if the
''' decoder ends early).
''' </summary>
Public Class BassStreamToWAV
    Inherits ReadOnlyAudioStream

    Private PCM As BassStream
    Private Header As Byte()
    Private Pos As Long

    Public Sub New(Filename As String, StartTime As Double, DurationTime As Double)
        PCM = New BassStream(Filename, StartTime, DurationTime)
        Dim f As NAudio.Wave.WaveFormat = PCM.Format
        Using ms As New IO.MemoryStream(44), w As New IO.BinaryWriter(ms)
            w.Write("RIFF".ToCharArray()) : w.Write(CInt(36 + PCM.Length)) : w.Write("WAVEfmt ".ToCharArray())
            w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(f.Channels)) : w.Write(f.SampleRate)
            w.Write(f.AverageBytesPerSecond) : w.Write(CShort(f.BlockAlign)) : w.Write(CShort(f.BitsPerSample))
            w.Write("data".ToCharArray()) : w.Write(CInt(PCM.Length))
            w.Flush()
            Header = ms.ToArray()
        End Using
    End Sub

    Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
        count = CInt(Math.Min(count, Length - Pos))
        If count <= 0 Then Return 0
        If Pos < Header.Length Then
            Dim n As Integer = CInt(Math.Min(count, Header.Length - Pos))
            Array.Copy(Header, Pos, buffer, offset, n)
            Pos += n
            Return n
        End If

        ' PCM is read in whole frames; a range request may start inside one.
        Dim align As Integer = PCM.Format.BlockAlign
        Dim dataPos As Long = Pos - Header.Length
        Dim skip As Integer = CInt(dataPos Mod align)
        ' Whole frames where possible, so that reads in a row never move the decoder back.
        If skip > 0 OrElse count < align Then count = Math.Min(count, align - skip) Else count -= count Mod align
        Dim tmp(((skip + count + align - 1) \ align) * align - 1) As Byte
        PCM.Position = dataPos - skip
        Dim got As Integer = 0
        Do While got < tmp.Length
            Dim r As Integer = PCM.Read(tmp, got, tmp.Length - got)
            If r = 0 Then Exit Do
            got += r
        Loop
        Array.Copy(tmp, skip, buffer, offset, count)
        Pos += count
        Return count
    End Function

    Public Overrides ReadOnly Property Length As Long
        Get
            Return Header.Length + PCM.Length
        End Get
    End Property

    Public Overrides Property Position As Long
        Get
            Return Pos
        End Get
        Set(value As Long)
            Pos = Math.Max(0, Math.Min(value, Length))
        End Set
    End Property

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso PCM IsNot Nothing Then PCM.Dispose()
        PCM = Nothing
        MyBase.Dispose(disposing)
    End Sub
End Class
