''' <summary>
''' Reads the header of a DSD file: DSF ("DSD " + "fmt " + "data" chunks, little-endian, each
''' channel in blocks of 4096 bytes, LSB first) or DFF (DSDIFF: "FRM8" with PROP/SND "FS  " and
''' "CHNL", then the "DSD " chunk, big-endian, channels interleaved byte by byte, MSB first).
''' A missing or other file reads as ChannelNum = 0.
''' </summary>
Public Class DSDBaiscFormatReader
    ''' <summary>The fields of the DSF "fmt " chunk; a DFF header is mapped onto them.</summary>
    Public Class DSDFormat_type
        Public ChannelNum As Integer
        ''' <summary>DSD sampling frequency: 2,822,400 Hz for DSD64.</summary>
        Public SamplesPerSec As Integer
        ''' <summary>DSD samples (bits) per channel.</summary>
        Public SampleCount As Long
        ''' <summary>Bytes of one channel before the next channel's: 4096 in DSF, 1 in DFF.</summary>
        Public BlockSizePerChannel As Integer
        ''' <summary>DSF with 1 bit per sample stores the oldest bit in the lowest place.</summary>
        Public bLSBFirst As Boolean
    End Class

    Public m_Format As New DSDFormat_type
    ''' <summary>File offset of the first sample byte.</summary>
    Public DataOffset As Long
    Public Duration As Double

    Public Sub ReadHeader(Filename As String)
        m_Format = New DSDFormat_type
        Try
            Using br As New IO.BinaryReader(IO.File.OpenRead(Filename))
                Select Case New String(br.ReadChars(4))
                    Case "DSD "
                        ReadDSF(br)
                    Case "FRM8"
                        ReadDFF(br)
                    Case Else
                        Throw New IO.InvalidDataException("Not a DSF or DFF file: " & Filename)
                End Select
            End Using
        Catch ex As Exception
            m_Format.ChannelNum = 0
        End Try
        Duration = m_Format.SampleCount / m_Format.SamplesPerSec
    End Sub

    Private Sub ReadDSF(br As IO.BinaryReader)
        ' "DSD " chunk: size 28, file size, metadata pointer.
        br.BaseStream.Position = br.ReadInt64()
        Do
            Dim id As New String(br.ReadChars(4))
            Dim size As Long = br.ReadInt64()
            Dim chunkStart As Long = br.BaseStream.Position - 12
            If id = "fmt " Then
                br.ReadInt32() : br.ReadInt32() : br.ReadInt32()   'version, format id, channel type
                m_Format.ChannelNum = br.ReadInt32()
                m_Format.SamplesPerSec = br.ReadInt32()
                m_Format.bLSBFirst = (br.ReadInt32() = 1)
                m_Format.SampleCount = br.ReadInt64()
                m_Format.BlockSizePerChannel = br.ReadInt32()
            ElseIf id = "data" Then
                DataOffset = br.BaseStream.Position
                Exit Do
            End If
            br.BaseStream.Position = chunkStart + size
        Loop
    End Sub

    Private Sub ReadDFF(br As IO.BinaryReader)
        br.ReadBytes(8)                          'FRM8 size
        If New String(br.ReadChars(4)) <> "DSD " Then Throw New IO.InvalidDataException("Not a DSDIFF file")
        m_Format.BlockSizePerChannel = 1
        Dim sndEnd As Long = 0
        Do
            Dim id As New String(br.ReadChars(4))
            If id.Length < 4 Then Throw New IO.EndOfStreamException("No DSD chunk")
            Dim size As Long = ReadBigEndian(br, 8)
            Dim next_ As Long = br.BaseStream.Position + size + (size And 1)
            Select Case id
                Case "PROP"
                    br.ReadChars(4)                  'SND
                    Continue Do                      'its sub-chunks follow
                Case "FS  "
                    m_Format.SamplesPerSec = CInt(ReadBigEndian(br, 4))
                Case "CHNL"
                    m_Format.ChannelNum = CInt(ReadBigEndian(br, 2))
                Case "DSD "
                    DataOffset = br.BaseStream.Position
                    m_Format.SampleCount = size * 8 \ m_Format.ChannelNum
                    Exit Do
            End Select
            br.BaseStream.Position = next_
        Loop
    End Sub

    Private Shared Function ReadBigEndian(br As IO.BinaryReader, bytes As Integer) As Long
        Dim v As Long = 0
        For Each b As Byte In br.ReadBytes(bytes)
            v = (v << 8) Or b
        Next
        Return v
    End Function
End Class
