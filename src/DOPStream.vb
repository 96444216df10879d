''' <summary>
''' A DSF or DFF file as DoP (DSD over PCM): 24-bit PCM frames at the DSD rate / 16 (176,400 Hz for
''' DSD64). Each sample carries a marker byte (0x05 and 0xFA in turn, frame by frame) on top of 16
''' DSD bits of its channel, oldest bit highest. The bytes have to reach the DAC unchanged.
''' </summary>
Public Class DOPStream
    Inherits ReadOnlyAudioStream

    Private Header As New DSDBaiscFormatReader
    Private fs As IO.FileStream
    Private Frames As Long
    Private FrameNo As Long
    Public ReadOnly Format As NAudio.Wave.WaveFormat

    Private Shared ReadOnly BitReverse As Byte() = MakeBitReverseTable()

    ''' <summary>
    ''' A DSD_TEST file (frmMain's hidden DoP test menu) holds one byte, which the DSD bits of both
    ''' channels repeat for 600 s of DSD64.
    ''' </summary>
    Private TestPattern As Byte() = Nothing

    Public Sub New(Filename As String)
        If mFileString.GetFileExtension(Filename).ToUpperInvariant = "DSD_TEST" Then
            TestPattern = IO.File.ReadAllBytes(Filename)
            Header.m_Format.ChannelNum = 2
            Frames = 600L * 2822400 \ 16
            Format = New NAudio.Wave.WaveFormat(2822400 \ 16, 24, 2)
            Exit Sub
        End If
        Header.ReadHeader(Filename)
        fs = New IO.FileStream(Filename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
        Frames = Header.m_Format.SampleCount \ 16
        Format = New NAudio.Wave.WaveFormat(Header.m_Format.SamplesPerSec \ 16, 24, Header.m_Format.ChannelNum)
    End Sub

    Private Shared Function MakeBitReverseTable() As Byte()
        Dim t(255) As Byte
        For i As Integer = 0 To 255
            For b As Integer = 0 To 7
                If (i And (1 << b)) <> 0 Then t(i) = t(i) Or CByte(1 << (7 - b))
            Next
        Next
        Return t
    End Function

    ''' <summary>
    ''' DSD bytes ByteIndex .. ByteIndex + Count - 1 of every channel, MSB first. The channel
    ''' blocks (4096 bytes in DSF, 1 byte in DFF) lie in groups, one block of each channel per group.
    ''' </summary>
    Private Function ReadDSDBytes(ByteIndex As Long, Count As Integer) As Byte()()
        If TestPattern IsNot Nothing Then
            Return {Enumerable.Repeat(TestPattern(0), Count).ToArray, Enumerable.Repeat(TestPattern(0), Count).ToArray}
        End If
        Dim ch As Integer = Header.m_Format.ChannelNum
        Dim blk As Integer = Header.m_Format.BlockSizePerChannel
        Dim firstGroup As Long = ByteIndex \ blk
        Dim lastGroup As Long = (ByteIndex + Count - 1) \ blk
        Dim raw(CInt((lastGroup - firstGroup + 1) * blk * ch) - 1) As Byte
        fs.Position = Header.DataOffset + firstGroup * blk * ch
        Dim got As Integer = 0
        Do While got < raw.Length
            Dim n As Integer = fs.Read(raw, got, raw.Length - got)
            If n = 0 Then Exit Do
            got += n
        Loop

        Dim result(ch - 1)() As Byte
        For c As Integer = 0 To ch - 1
            result(c) = New Byte(Count - 1) {}
            For i As Integer = 0 To Count - 1
                Dim idx As Long = ByteIndex + i
                Dim b As Byte = raw(CInt((idx \ blk - firstGroup) * blk * ch + c * blk + idx Mod blk))
                result(c)(i) = If(Header.m_Format.bLSBFirst, BitReverse(b), b)
            Next
        Next
        Return result
    End Function

    Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
        Dim ch As Integer = Header.m_Format.ChannelNum
        Dim n As Integer = CInt(Math.Min(count \ (3 * ch), Frames - FrameNo))
        If n <= 0 Then Return 0
        Dim dsd = ReadDSDBytes(FrameNo * 2, n * 2)
        Dim p As Integer = offset
        For f As Integer = 0 To n - 1
            Dim marker As Byte = If((FrameNo + f) Mod 2 = 0, CByte(&H5), CByte(&HFA))
            For c As Integer = 0 To ch - 1
                ' Little-endian 24 bit: the newer DSD byte lowest, the older one above it.
                buffer(p) = dsd(c)(f * 2 + 1)
                buffer(p + 1) = dsd(c)(f * 2)
                buffer(p + 2) = marker
                p += 3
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
            FrameNo = Math.Min(value \ Format.BlockAlign, Frames)
        End Set
    End Property

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso fs IsNot Nothing Then fs.Dispose()
        fs = Nothing
        MyBase.Dispose(disposing)
    End Sub
End Class
