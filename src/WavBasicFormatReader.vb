''' <summary>
''' Reads the format of a WAV file (fmt and data chunks) without reading its samples. A missing or
''' damaged file throws; a mono file reads as Channels = 1 and the callers refuse it.
''' </summary>
Public Class WavBasicFormatReader
    Public Channels As Integer
    Public SampleRate As Integer
    Public BitDepth As Integer
    ''' <summary>Seconds: data chunk bytes / bytes per second.</summary>
    Public Duration As Double

    Public Sub ReadHeaderFormat(Filename As String)
        Using wr As New NAudio.Wave.WaveFileReader(Filename)
            Channels = wr.WaveFormat.Channels
            SampleRate = wr.WaveFormat.SampleRate
            BitDepth = wr.WaveFormat.BitsPerSample
            Duration = wr.Length / wr.WaveFormat.AverageBytesPerSecond
        End Using
    End Sub
End Class
