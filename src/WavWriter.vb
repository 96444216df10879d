''' <summary>
''' Writes raw PCM bytes into a WAV file. The header is written first with empty sizes; Dispose
''' fills in the RIFF and data sizes.
''' </summary>
Public Class WavWriter
    Implements IDisposable

    Private Filename As String
    Private Writer As NAudio.Wave.WaveFileWriter

    Public Sub New(Filename As String)
        Me.Filename = Filename
    End Sub

    Public Sub WriteHeader(SampleRate As Integer, BitsPerSample As Integer, Channels As Integer)
        Writer = New NAudio.Wave.WaveFileWriter(Filename, New NAudio.Wave.WaveFormat(SampleRate, BitsPerSample, Channels))
    End Sub

    ''' <summary>Count bytes of interleaved little-endian samples.</summary>
    Public Sub WriteIntBytesArray(Buffer As Byte(), Count As Integer)
        Writer.Write(Buffer, 0, Count)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Writer IsNot Nothing Then Writer.Dispose()
        Writer = Nothing
    End Sub
End Class
