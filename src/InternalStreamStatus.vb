''' <summary>
''' One track opened by the local player: its file, its decoded stream and the formats of both.
''' </summary>
Public Class InternalStreamStatus
    Public AudioFilename As String
    Public AudioStream As System.IO.Stream
    Public AudioFormat As AudioFormat_define
    ''' <summary>
    ''' Set by CUrrentPosition once PreLoadRequest has been raised for this track.
    ''' </summary>
    Public bPreLoadRequested As Boolean = False

    Public Class AudioFormat_define
        Public Enum TypeOFAudioStream_Enum
            WAVE
            DoP
            DSD2PCM
        End Enum
        Public TypeOFAudioStream As TypeOFAudioStream_Enum
        Public PCMFormat As NAudio.Wave.WaveFormat
        Public DoPFormat As NAudio.Wave.WaveFormat

        ''' <summary>
        ''' DoP streams give their format in DoPFormat and leave PCMFormat Nothing.
        ''' </summary>
        Public Sub New(StreamType As TypeOFAudioStream_Enum, PCMFormat As NAudio.Wave.WaveFormat, DoPFormat As NAudio.Wave.WaveFormat)
            Me.TypeOFAudioStream = StreamType
            Me.PCMFormat = PCMFormat
            Me.DoPFormat = DoPFormat
        End Sub
    End Class

    Public Sub New()
    End Sub

    Public Sub New(Filename As String, AudioStream As System.IO.Stream, AudioFormat As AudioFormat_define)
        Me.AudioFilename = Filename
        Me.AudioStream = AudioStream
        Me.AudioFormat = AudioFormat
    End Sub

    ''' <summary>
    ''' The format sent to the device: the DoP container format for DoP, otherwise the PCM format.
    ''' </summary>
    Public ReadOnly Property PCMFormat As NAudio.Wave.WaveFormat
        Get
            If Me.AudioFormat.TypeOFAudioStream = AudioFormat_define.TypeOFAudioStream_Enum.DoP Then Return Me.AudioFormat.DoPFormat
            Return Me.AudioFormat.PCMFormat
        End Get
    End Property

    ''' <summary>
    ''' Two tracks can follow each other on one device buffer only when these strings are equal.
    ''' </summary>
    Public Function PCMFormatToString() As String
        Return String.Format("{0}Hz/{1}bit/{2}ch", Me.PCMFormat.SampleRate, Me.PCMFormat.BitsPerSample, Me.PCMFormat.Channels)
    End Function

    Public Sub Close()
        If Me.AudioStream IsNot Nothing Then
            Me.AudioStream.Close()
            Me.AudioStream = Nothing
        End If
    End Sub
End Class
