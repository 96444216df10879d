''' <summary>
''' The PCM of a section of a WAV file, from StartTime for DurationTime seconds (0 = to the end).
''' Length and Position count bytes of the section only, because the player takes the track's
''' duration from Length.
''' </summary>
Public Class WavReaderStream
    Inherits ReadOnlyAudioStream

    Private Reader As NAudio.Wave.WaveFileReader
    Private StartByte As Long
    Private SectionBytes As Long
    Public ReadOnly Format As NAudio.Wave.WaveFormat

    Public Sub New(Filename As String, StartTime As Double, DurationTime As Double)
        Reader = New NAudio.Wave.WaveFileReader(Filename)
        Format = Reader.WaveFormat
        ' Whole sample frames: 0.5 s at 44,100 Hz, 16 bit, stereo starts at byte 88,200.
        StartByte = Math.Min(CLng(StartTime * Format.SampleRate) * Format.BlockAlign, Reader.Length)
        SectionBytes = Reader.Length - StartByte
        If DurationTime > 0 Then SectionBytes = Math.Min(SectionBytes, CLng(DurationTime * Format.SampleRate) * Format.BlockAlign)
        Reader.Position = StartByte
    End Sub

    Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
        ' WaveFileReader reads whole frames only.
        count = CInt(Math.Min(count, SectionBytes - Position))
        count -= count Mod Format.BlockAlign
        If count <= 0 Then Return 0
        Return Reader.Read(buffer, offset, count)
    End Function

    Public Overrides ReadOnly Property Length As Long
        Get
            Return SectionBytes
        End Get
    End Property

    Public Overrides Property Position As Long
        Get
            Return Reader.Position - StartByte
        End Get
        Set(value As Long)
            Reader.Position = StartByte + Math.Min(value, SectionBytes)
        End Set
    End Property

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso Reader IsNot Nothing Then Reader.Dispose()
        Reader = Nothing
        MyBase.Dispose(disposing)
    End Sub
End Class
