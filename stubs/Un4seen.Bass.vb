' Stand-in for the BASS audio library (Un4seen BASS.NET, namespace Un4seen.Bass), which is native
' and not to be had here. Only the members that JalreLia's BassStream, BassStreamToWAV and
' BassInitClose call. A decoding stream is handed to Debian's ffmpeg: ffprobe reads the channel
' info and length, and ffmpeg decodes the file to raw 32-bit float PCM on its standard output,
' restarted with -ss after a seek.
Imports System.Diagnostics
Imports System.Globalization

Namespace Global.Un4seen.Bass

    <Flags>
    Public Enum BASSFlag
        BASS_DEFAULT = 0
        BASS_SAMPLE_FLOAT = &H100
        BASS_STREAM_PRESCAN = &H20000
        BASS_STREAM_DECODE = &H200000
    End Enum

    Public Enum BASSMode
        BASS_POS_BYTE = 0
    End Enum

    <Flags>
    Public Enum BASSInit
        BASS_DEVICE_DEFAULT = 0
    End Enum

    Public Class BASS_CHANNELINFO
        Public freq As Integer
        Public chans As Integer
        ''' <summary>Bits per sample of the source; 0 where the codec has none (MP3, AAC).</summary>
        Public origres As Integer
    End Class

    Public NotInheritable Class Bass
        Private Class DecodeChannel
            Public Filename As String
            Public Info As New BASS_CHANNELINFO
            Public LengthBytes As Long
            Public PositionBytes As Long
            Public Decoder As Process
        End Class

        Private Shared ReadOnly Channels As New Dictionary(Of Integer, DecodeChannel)
        Private Shared NextHandle As Integer = 1

        ''' <summary>Device 0 is BASS's "no sound" device: decoding only.</summary>
        Public Shared Function BASS_Init(device As Integer, freq As Integer, flags As BASSInit, win As IntPtr) As Boolean
            Return True
        End Function

        ''' <summary>Frees every stream still open.</summary>
        Public Shared Function BASS_Free() As Boolean
            Dim open As List(Of Integer)
            SyncLock Channels
                open = Channels.Keys.ToList()
            End SyncLock
            For Each h In open
                BASS_StreamFree(h)
            Next
            Return True
        End Function

        Private Shared Function Quote(s As String) As String
            Return """" & s.Replace("\", "\\").Replace("""", "\""") & """"
        End Function

        Private Shared Function Run(exe As String, args As String) As Process
            Dim psi As New ProcessStartInfo(exe, args)
            psi.UseShellExecute = False
            psi.RedirectStandardOutput = True
            psi.CreateNoWindow = True
            Return Process.Start(psi)
        End Function

        ''' <summary>
        ''' Only decoding float streams (BASS_STREAM_DECODE Or BASS_SAMPLE_FLOAT) are made here.
        ''' BASS_STREAM_PRESCAN counts an MP3's samples by decoding it, as BASS scans its frames;
        ''' other lengths come from the container. Returns 0 when the file has no audio.
        ''' </summary>
        Public Shared Function BASS_StreamCreateFile(file As String, offset As Long, length As Long, flags As BASSFlag) As Integer
            Dim ch As New DecodeChannel With {.Filename = file}
            Dim values As New Dictionary(Of String, String)
            Using p = Run("ffprobe", "-v error -select_streams a:0 -show_entries stream=codec_name,channels,sample_rate,bits_per_raw_sample,duration:format=duration -of default=nw=1 " & Quote(file))
                For Each line In p.StandardOutput.ReadToEnd().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
                    Dim kv = line.Trim().Split({"="c}, 2)
                    If kv.Length = 2 AndAlso kv(1) <> "N/A" AndAlso Not values.ContainsKey(kv(0)) Then values(kv(0)) = kv(1)
                Next
                p.WaitForExit()
            End Using
            If Not values.ContainsKey("sample_rate") Then Return 0

            ch.Info.freq = Integer.Parse(values("sample_rate"))
            ch.Info.chans = Integer.Parse(values("channels"))
            If values.ContainsKey("bits_per_raw_sample") Then ch.Info.origres = Integer.Parse(values("bits_per_raw_sample"))
            If (flags And BASSFlag.BASS_STREAM_PRESCAN) <> 0 AndAlso values("codec_name") = "mp3" Then
                ' One unsigned byte a sample.
                Using p = Run("ffmpeg", "-v error -i " & Quote(file) & " -map 0:a:0 -f u8 -c:a pcm_u8 -")
                    Dim buf(65535) As Byte, total As Long = 0, n As Integer
                    Do
                        n = p.StandardOutput.BaseStream.Read(buf, 0, buf.Length)
                        total += n
                    Loop While n > 0
                    p.WaitForExit()
                    ch.LengthBytes = total * 4
                End Using
            Else
                Dim seconds As Double = Double.Parse(values("duration"), CultureInfo.InvariantCulture)
                ch.LengthBytes = CLng(Math.Round(seconds * ch.Info.freq)) * ch.Info.chans * 4
            End If

            SyncLock Channels
                Dim h = NextHandle
                NextHandle += 1
                Channels(h) = ch
                Return h
            End SyncLock
        End Function

        Private Shared Function GetChannel(handle As Integer) As DecodeChannel
            SyncLock Channels
                Return Channels(handle)
            End SyncLock
        End Function

        Public Shared Function BASS_ChannelGetInfo(handle As Integer) As BASS_CHANNELINFO
            Return GetChannel(handle).Info
        End Function

        Public Shared Function BASS_ChannelGetLength(handle As Integer, mode As BASSMode) As Long
            Return GetChannel(handle).LengthBytes
        End Function

        Public Shared Function BASS_ChannelSetPosition(handle As Integer, pos As Long, mode As BASSMode) As Boolean
            Dim ch = GetChannel(handle)
            StopDecoder(ch)
            ch.PositionBytes = pos
            Return True
        End Function

        ''' <summary>Length is in bytes; returns the bytes decoded, or -1 at the end.</summary>
        Public Shared Function BASS_ChannelGetData(handle As Integer, buffer As Single(), length As Integer) As Integer
            Dim ch = GetChannel(handle)
            If ch.Decoder Is Nothing Then
                Dim seconds As Double = ch.PositionBytes / 4 / ch.Info.chans / ch.Info.freq
                ch.Decoder = Run("ffmpeg", "-v error -ss " & seconds.ToString("R", CultureInfo.InvariantCulture) & " -i " & Quote(ch.Filename) & " -map 0:a:0 -f f32le -c:a pcm_f32le -")
            End If
            Dim raw(length - 1) As Byte, got As Integer = 0
            Do While got < length
                Dim n = ch.Decoder.StandardOutput.BaseStream.Read(raw, got, length - got)
                If n = 0 Then Exit Do
                got += n
            Loop
            got -= got Mod 4
            If got = 0 Then Return -1
            System.Buffer.BlockCopy(raw, 0, buffer, 0, got)
            ch.PositionBytes += got
            Return got
        End Function

        Private Shared Sub StopDecoder(ch As DecodeChannel)
            If ch.Decoder Is Nothing Then Exit Sub
            Try
                If Not ch.Decoder.HasExited Then ch.Decoder.Kill()
                ch.Decoder.WaitForExit()
            Catch ex As InvalidOperationException
            End Try
            ch.Decoder.Dispose()
            ch.Decoder = Nothing
        End Sub

        Public Shared Function BASS_StreamFree(handle As Integer) As Boolean
            Dim ch As DecodeChannel = Nothing
            SyncLock Channels
                If Not Channels.TryGetValue(handle, ch) Then Return False
                Channels.Remove(handle)
            End SyncLock
            StopDecoder(ch)
            Return True
        End Function
    End Class
End Namespace
