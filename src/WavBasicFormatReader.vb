''' <summary>
''' Reads the format of a WAV file (fmt and data chunks) without reading its samples. A missing or
''' damaged file reads as Channels = 0 and a mono file as Channels = 1; the callers refuse both.
''' </summary>
Public Class WavBasicFormatReader
    Public Channels As Integer
    Public SampleRate As Integer
    Public BitDepth As Integer
    ''' <summary>Seconds: data chunk bytes / bytes per second.</summary>
    Public Duration As Double

    Public Sub ReadHeaderFormat(Filename As String)
        Try
            Using wr As New NAudio.Wave.WaveFileReader(Filename)
                Channels = wr.WaveFormat.Channels
                SampleRate = wr.WaveFormat.SampleRate
                BitDepth = wr.WaveFormat.BitsPerSample
                Duration = wr.Length / wr.WaveFormat.AverageBytesPerSecond
            End Using
        Catch ex As Exception
            Channels = 0
        End Try
    End Sub
End Class
