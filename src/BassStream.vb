Imports Un4seen.Bass

''' <summary>
''' FLAC, MP3, M4A, AAC and APE decoded by BASS to PCM: a section from StartTime for DurationTime
''' seconds (0 = to the end). BASS decodes to float; the samples go out as integers of the source's
''' bits (24 for 24-bit FLAC, so it comes back exactly) or 16 where the codec has none.
''' Length and Position count bytes of the section only.
''' </summary>
Public Class BassStream
    Inherits ReadOnlyAudioStream

    ''' <summary>The PCM format; BASS calls the sample rate SamplesPerSec.</summary>
    Public Class BassWaveFormat
        Inherits NAudio.Wave.WaveFormat
        Public Sub New(SampleRate As Integer, BitsPerSample As Integer, Channels As Integer)
            MyBase.New(SampleRate, BitsPerSample, Channels)
        End Sub
        Public ReadOnly Property SamplesPerSec As Integer
            Get
                Return SampleRate
            End Get
        End Property
    End Class

    Private hStream As Integer
    Private StartFrame As Long
    Private Frames As Long
    Private FrameNo As Long
    Public ReadOnly Format As BassWaveFormat
    ''' <summary>Seconds of the section.</summary>
    Public ReadOnly Duration As Double

    Public Sub New(Filename As String, StartTime As Double, DurationTime As Double)
        hStream = Bass.BASS_StreamCreateFile(Filename, 0, 0, BASSFlag.BASS_STREAM_DECODE Or BASSFlag.BASS_SAMPLE_FLOAT Or BASSFlag.BASS_STREAM_PRESCAN)
        If hStream = 0 Then Throw New NotSupportedException("BASS cannot decode " & Filename)
        Dim info As BASS_CHANNELINFO = Bass.BASS_ChannelGetInfo(hStream)
        Format = New BassWaveFormat(info.freq, If(info.origres > 16, 24, 16), info.chans)

        Dim total As Long = Bass.BASS_ChannelGetLength(hStream, BASSMode.BASS_POS_BYTE) \ (4 * info.chans)
        StartFrame = Math.Min(CLng(StartTime * info.freq), total)
        Frames = total - StartFrame
        If DurationTime > 0 Then Frames = Math.Min(Frames, CLng(DurationTime * info.freq))
        Duration = Frames / info.freq
        If StartFrame > 0 Then Bass.BASS_ChannelSetPosition(hStream, StartFrame * 4 * info.chans, BASSMode.BASS_POS_BYTE)
    End Sub

    Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
        Dim ch As Integer = Format.Channels
        Dim n As Integer = CInt(Math.Min(count \ Format.BlockAlign, Frames - FrameNo))
        If n <= 0 Then Return 0
        Dim samples(n * ch - 1) As Single
        Dim got As Integer = Bass.BASS_ChannelGetData(hStream, samples, n * ch * 4)
        If got <= 0 Then Return 0
        n = got \ (4 * ch)

        Dim bytes As Integer = Format.BitsPerSample \ 8
        Dim full As Double = 1 << (Format.BitsPerSample - 1)
        Dim p As Integer = offset
        For i As Integer = 0 To n * ch - 1
            Dim v As Integer = CInt(Math.Max(-full, Math.Min(full - 1, Math.Round(samples(i) * full))))
            For b As Integer = 0 To bytes - 1
                buffer(p) = CByte((v >> (8 * b)) And &HFF)
                p += 1
            Next
        Next
        FrameNo += n
        Return p - offset
    End Function

    Public Overrides ReadOnly Property Length As Long
        Get
            Return Frames * Format.BlockAlign
        End Get
    End Property

    Public Overrides Property Position As Long
        Get
            Return FrameNo * Format.BlockAlign
        End Get
        Set(value As Long)
            Dim f As Long = Math.Min(value \ Format.BlockAlign, Frames)
            If f = FrameNo Then Exit Property
            FrameNo = f
            Bass.BASS_ChannelSetPosition(hStream, (StartFrame + f) * 4 * Format.Channels, BASSMode.BASS_POS_BYTE)
        End Set
    End Property

    Protected Overrides Sub Dispose(disposing As Boolean)
        If hStream <> 0 Then Bass.BASS_StreamFree(hStream)
        hStream = 0
        MyBase.Dispose(disposing)
    End Sub
End Class
