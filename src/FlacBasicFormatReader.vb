Imports System.IO

''' <summary>
''' Reads the format of a FLAC file from its STREAMINFO block, the first metadata block after the
''' "fLaC" marker. A missing file or one that is not FLAC reads as Channels = 0.
''' </summary>
Public Class FlacBasicFormatReader
    Public Channels As Integer
    Public SampleRate As Integer
    Public BitsPerSample As Integer
    ' Seconds: total samples per channel / sample rate.
    Public Duration As Double

    Public Sub ReadMetadata(Filename As String)
        Try
            ReadStreamInfo(Filename)
        Catch ex As Exception
            Channels = 0
        End Try
    End Sub

    Private Sub ReadStreamInfo(Filename As String)
        Dim head(3 + 4 + 34) As Byte
        Using fs As New FileStream(Filename, FileMode.Open, FileAccess.Read)
            If fs.Read(head, 0, head.Length) <> head.Length OrElse Text.Encoding.ASCII.GetString(head, 0, 4) <> "fLaC" Then
                Throw New InvalidDataException("Not a FLAC file: " & Filename)
            End If
        End Using
        ' Byte 4 is the block header: last-block flag and block type, 0 = STREAMINFO.
        If (head(4) And &H7F) <> 0 Then Throw New InvalidDataException("FLAC STREAMINFO not found: " & Filename)

        ' STREAMINFO bytes 10 to 17 (file offset 18) hold 64 bits: sample rate 20, channels - 1 3,
        ' bits per sample - 1 5, total samples 36.
        Dim bits As ULong = 0
        For i = 18 To 25
            bits = (bits << 8) Or head(i)
        Next
        SampleRate = CInt(bits >> 44)
        Channels = CInt((bits >> 41) And &H7UL) + 1
        BitsPerSample = CInt((bits >> 36) And &H1FUL) + 1
        Dim totalSamples As Long = CLng(bits And &HFFFFFFFFFUL)
        Duration = totalSamples / SampleRate
    End Sub
End Class
