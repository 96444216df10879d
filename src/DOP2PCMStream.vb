''' <summary>
''' A DSF or DFF file as PCM: 24 bit at the DSD rate / 32 (88,200 Hz for DSD64). It reads the file
''' as DoP and sums each run of 32 DSD bits (two DoP samples) of a channel, +1 for a one and -1 for
''' a zero, into one PCM sample (InsertZeroAndCrop.Crop: a boxcar low-pass and decimation).
''' </summary>
Public Class DOP2PCMStream
    Inherits ReadOnlyAudioStream

    Private DoP As DOPStream
    Private Decimator As New InsertZeroAndCrop(32)
    Private Frames As Long
    Private FrameNo As Long
    Public ReadOnly Format As NAudio.Wave.WaveFormat

    Public Sub New(Filename As String)
        DoP = New DOPStream(Filename)
        Frames = DoP.Length \ DoP.Format.BlockAlign \ 2
        Format = New NAudio.Wave.WaveFormat(DoP.Format.SampleRate \ 2, 24, DoP.Format.Channels)
    End Sub

    Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
        Dim ch As Integer = Format.Channels
        Dim n As Integer = CInt(Math.Min(count \ Format.BlockAlign, Frames - FrameNo))
        If n <= 0 Then Return 0
        Dim dopBytes(n * 2 * DoP.Format.BlockAlign - 1) As Byte
        DoP.Position = FrameNo * 2 * DoP.Format.BlockAlign
        DoP.Read(dopBytes, 0, dopBytes.Length)

        Dim bits(n * 32 - 1) As Double
        Dim sums() As Double = Nothing
        For c As Integer = 0 To ch - 1
            For s As Integer = 0 To n * 2 - 1
                ' A DoP sample holds its 16 DSD bits in its middle (older) and low bytes.
                Dim p As Integer = (s * ch + c) * 3
                Dim w As Integer = (CInt(dopBytes(p + 1)) << 8) Or dopBytes(p)
                For b As Integer = 0 To 15
                    bits(s * 16 + b) = If((w And (&H8000 >> b)) <> 0, 1.0, -1.0)
                Next
            Next
            Decimator.Crop(bits, sums)
            For f As Integer = 0 To n - 1
                ' -32..32 to 24 bit: 32 ones in a row are full scale.
                Dim v As Integer = CInt(Math.Max(-8388608, Math.Min(8388607, sums(f) * 262144)))
                Dim q As Integer = offset + (f * ch + c) * 3
                buffer(q) = CByte(v And &HFF)
                buffer(q + 1) = CByte((v >> 8) And &HFF)
                buffer(q + 2) = CByte((v >> 16) And &HFF)
            Next
        Next
        FrameNo += n
        Return n * Format.BlockAlign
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
            FrameNo = Math.Min(value \ Format.BlockAlign, Frames)
        End Set
    End Property

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso DoP IsNot Nothing Then DoP.Dispose()
        DoP = Nothing
        MyBase.Dispose(disposing)
    End Sub
End Class
