''' <summary>
''' Builds WAV, DSF and DFF files byte by byte, plus FLAC and MP3 through ffmpeg, all in one shared
''' temp directory. It then checks the program's header readers for channels, rate, depth and
''' duration, and its streams (WavReaderStream, DOPStream, DOP2PCMStream, BassStream,
''' BassStreamToWAV) for the exact bytes of a start/length section. The DoP expectation is built
''' once from the raw channel bytes and must match both DSF and DFF layouts. The DSD-to-PCM test
''' encodes a 1 kHz sine by sigma-delta and accepts each decoded 24-bit sample within 7% of full
''' scale. BassStreamToWAV is also read from the middle of a sample frame.
''' </summary>
Public Class StreamsTests
    Private Shared ReadOnly Dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "JalreLiaStreams", Guid.NewGuid().ToString())).FullName

    ''' <summary>A plain 44-byte-header PCM WAV file.</summary>
    Private Shared Function WriteWav(name As String, rate As Integer, bits As Integer, ch As Integer, data As Byte()) As String
        Dim f = Path.Combine(Dir, name)
        Using w As New BinaryWriter(File.Create(f))
            w.Write("RIFF".ToCharArray()) : w.Write(36 + data.Length) : w.Write("WAVEfmt ".ToCharArray())
            w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(ch)) : w.Write(rate) : w.Write(rate * ch * bits \ 8)
            w.Write(CShort(ch * bits \ 8)) : w.Write(CShort(bits))
            w.Write("data".ToCharArray()) : w.Write(data.Length) : w.Write(data)
        End Using
        Return f
    End Function

    Private Shared Function RandomBytes(n As Integer, seed As Integer) As Byte()
        Dim b(n - 1) As Byte
        Dim r As New Random(seed)
        r.NextBytes(b)
        Return b
    End Function

    Private Shared Function ReadAll(s As Stream) As Byte()
        Using m As New MemoryStream
            Dim buf(9999) As Byte
            Do
                Dim n = s.Read(buf, 0, buf.Length)
                If n = 0 Then Exit Do
                m.Write(buf, 0, n)
            Loop
            Return m.ToArray()
        End Using
    End Function

    ''' <summary>DSF: channel blocks of 4096 bytes, bits stored LSB first, last block zero-padded.</summary>
    Private Shared Function WriteDsf(name As String, chans As Byte()()) As String
        Dim f = Path.Combine(Dir, name)
        Dim n = chans(0).Length, blocks = (n + 4095) \ 4096
        Using w As New BinaryWriter(File.Create(f))
            w.Write("DSD ".ToCharArray()) : w.Write(28L) : w.Write(0L) : w.Write(0L)
            w.Write("fmt ".ToCharArray()) : w.Write(52L) : w.Write(1) : w.Write(0) : w.Write(2) : w.Write(chans.Length)
            w.Write(2822400) : w.Write(1) : w.Write(CLng(n) * 8) : w.Write(4096) : w.Write(0)
            w.Write("data".ToCharArray()) : w.Write(12L + blocks * 4096L * chans.Length)
            For b = 0 To blocks - 1
                For Each c In chans
                    For i = b * 4096 To b * 4096 + 4095
                        Dim v As Integer = If(i < n, c(i), 0), r As Integer = 0
                        For k = 0 To 7
                            If (v And (1 << k)) <> 0 Then r = r Or (1 << (7 - k))
                        Next
                        w.Write(CByte(r))
                    Next
                Next
            Next
        End Using
        Return f
    End Function

    ''' <summary>DFF (DSDIFF): big-endian chunks, channels interleaved byte by byte, MSB first.</summary>
    Private Shared Function WriteDff(name As String, chans As Byte()()) As String
        Dim f = Path.Combine(Dir, name)
        Dim n = chans(0).Length, ch = chans.Length
        Dim be = Function(v As Long, size As Integer) Enumerable.Range(0, size).Select(Function(i) CByte((v >> (8 * (size - 1 - i))) And &HFF)).ToArray()
        Dim ascii = Function(s As String) Text.Encoding.ASCII.GetBytes(s)
        Dim body As New List(Of Byte)
        body.AddRange(ascii("DSD ")) : body.AddRange(ascii("FVER")) : body.AddRange(be(4, 8)) : body.AddRange(be(&H1050000, 4))
        body.AddRange(ascii("PROP")) : body.AddRange(be(4 + 12 + 4 + 12 + 2 + 4 * ch, 8)) : body.AddRange(ascii("SND "))
        body.AddRange(ascii("FS  ")) : body.AddRange(be(4, 8)) : body.AddRange(be(2822400, 4))
        body.AddRange(ascii("CHNL")) : body.AddRange(be(2 + 4 * ch, 8)) : body.AddRange(be(ch, 2))
        For c = 0 To ch - 1 : body.AddRange(ascii(If(c = 0, "SLFT", "SRGT"))) : Next
        body.AddRange(ascii("DSD ")) : body.AddRange(be(CLng(n) * ch, 8))
        For i = 0 To n - 1
            For Each c In chans : body.Add(c(i)) : Next
        Next
        File.WriteAllBytes(f, ascii("FRM8").Concat(be(body.Count, 8)).Concat(body).ToArray())
        Return f
    End Function

    <Fact>
    Public Sub WavHeaderAndSection()
        ' 1 s of 44.1 kHz 16-bit stereo
        Dim data = RandomBytes(176400, 1)
        Dim wav = WriteWav("a.wav", 44100, 16, 2, data)
        Dim h As New WavBasicFormatReader
        h.ReadHeaderFormat(wav)
        Assert.Equal({2, 44100, 16}, {h.Channels, h.SampleRate, h.BitDepth})
        Assert.Equal(1.0, h.Duration, 6)
        h.ReadHeaderFormat(WriteWav("mono.wav", 44100, 16, 1, RandomBytes(100, 2)))
        Assert.Equal(1, h.Channels)
        h.ReadHeaderFormat(Path.Combine(Dir, "missing.wav"))
        Assert.Equal(0, h.Channels)

        Using s As New WavReaderStream(wav, 0.25, 0.5)
            Assert.Equal(44100, s.Format.SampleRate)
            Assert.Equal(88200L, s.Length)
            Assert.Equal(data.Skip(44100).Take(88200).ToArray(), ReadAll(s))
        End Using
    End Sub

    <Fact>
    Public Sub DsfAndDffHeadersAndDoP()
        ' 10,000 DSD bytes a channel: three DSF blocks, the last one padded.
        Dim chans = {RandomBytes(10000, 3), RandomBytes(10000, 4)}
        Dim expected As New List(Of Byte)
        For f = 0 To 4999
            For Each c In chans
                expected.AddRange({c(2 * f + 1), c(2 * f), If(f Mod 2 = 0, CByte(5), CByte(&HFA))})
            Next
        Next
        For Each file In {WriteDsf("a.dsf", chans), WriteDff("a.dff", chans)}
            Dim h As New DSDBaiscFormatReader
            h.ReadHeader(file)
            Assert.Equal(2, h.m_Format.ChannelNum)
            Assert.Equal(2822400, h.m_Format.SamplesPerSec)
            Assert.Equal(80000 / 2822400, h.Duration, 9)
            Using s As New DOPStream(file)
                Assert.Equal({176400, 24, 2}, {s.Format.SampleRate, s.Format.BitsPerSample, s.Format.Channels})
                Assert.Equal(expected.ToArray(), ReadAll(s))
            End Using
        Next
        Dim mono As New DSDBaiscFormatReader
        mono.ReadHeader(WriteDsf("mono.dsf", {chans(0)}))
        Assert.Equal(1, mono.m_Format.ChannelNum)
    End Sub

    <Fact>
    Public Sub DsdToPcmAt88k2ThroughWavWriter()
        ' 0.05 s of a 1 kHz sine at half scale through a first-order sigma-delta modulator.
        Dim n = 141120, bytes(n \ 8 - 1) As Byte, integ = 0.0, y = 0.0
        For i = 0 To n - 1
            integ += 0.5 * Math.Sin(2 * Math.PI * 1000 * i / 2822400) - y
            y = If(integ >= 0, 1.0, -1.0)
            If y > 0 Then bytes(i \ 8) = bytes(i \ 8) Or CByte(&H80 >> (i Mod 8))
        Next
        Dim dsf = WriteDsf("sine.dsf", {bytes, bytes})
        Dim wav = Path.ChangeExtension(dsf, ".wav")

        ' As frmMain.ConvertDSDtoWAVFile does it.
        Dim wW As New WavWriter(wav)
        Dim DSS As New DOP2PCMStream(dsf)
        Assert.Equal({88200, 24, 2}, {DSS.Format.SampleRate, DSS.Format.BitsPerSample, DSS.Format.Channels})
        wW.WriteHeader(88200, 24, 2)
        Dim buffer = New Byte(60000 - 1) {}, reads As Integer
        Do
            reads = DSS.Read(buffer, 0, buffer.Count)
            If reads > 0 Then wW.WriteIntBytesArray(buffer, reads)
        Loop While reads > 0
        DSS.Dispose()
        wW.Dispose()

        Dim h As New WavBasicFormatReader
        h.ReadHeaderFormat(wav)
        Assert.Equal({2, 88200, 24}, {h.Channels, h.SampleRate, h.BitDepth})
        Assert.Equal(0.05, h.Duration, 6)
        Dim pcm = File.ReadAllBytes(wav).Skip(CInt(New FileInfo(wav).Length - 4410 * 6)).ToArray()
        For k = 0 To 4409
            Dim v = ((CInt(pcm(k * 6 + 5)) << 24) Or (CInt(pcm(k * 6 + 4)) << 16) Or (CInt(pcm(k * 6 + 3)) << 8)) >> 8
            Dim want = 0.5 * Math.Sin(2 * Math.PI * 1000 * (k * 32 + 15.5) / 2822400) * 8388608
            Assert.InRange(v - want, -0.07 * 8388608, 0.07 * 8388608)
        Next
    End Sub
    Private Shared Function FFmpeg(source As String, target As String) As String
        Dim f = Path.Combine(Dir, target)
        Using p = Process.Start(New ProcessStartInfo("ffmpeg", "-v error -y -i """ & source & """ """ & f & """") With {.UseShellExecute = False})
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
        End Using
        Return f
    End Function

    <Fact>
    Public Sub FlacComesBackExactAndMp3HasItsLength()
        ' 1 s of 44.1 kHz 24-bit stereo noise at -12 dB
        Dim data = RandomBytes(264600, 5)
        For i = 2 To data.Length - 1 Step 3
            data(i) = CByte(If(data(i) >= 128, data(i) Or &HE0, data(i) And &H1F))
        Next
        Dim wav = WriteWav("b.wav", 44100, 24, 2, data)
        Using s As New BassStream(FFmpeg(wav, "b.flac"), 0, 0)
            Assert.Equal({2, 44100, 24}, {s.Format.Channels, s.Format.SamplesPerSec, s.Format.BitsPerSample})
            Assert.Equal(1.0, s.Duration, 6)
            Assert.Equal(data, ReadAll(s))
        End Using
        Using s As New BassStream(FFmpeg(wav, "b.mp3"), 0.5, 0)
            Assert.Equal({2, 44100, 16}, {s.Format.Channels, s.Format.SamplesPerSec, s.Format.BitsPerSample})
            Assert.Equal(0.5, s.Duration, 3)
            Assert.Equal(s.Length, ReadAll(s).Length)
        End Using
    End Sub

    <Fact>
    Public Sub BassStreamToWAVIsASeekableWavOfTheSection()
        Dim data = RandomBytes(176400, 6)
        Dim flac = FFmpeg(WriteWav("c.wav", 44100, 16, 2, data), "c.flac")
        Dim section = data.Skip(44100).Take(88200).ToArray()
        Using s As New BassStreamToWAV(flac, 0.25, 0.5)
            Assert.Equal(44L + 88200, s.Length)
            Dim whole = ReadAll(s)
            Dim wav = Path.Combine(Dir, "c-section.wav")
            File.WriteAllBytes(wav, whole)
            Dim h As New WavBasicFormatReader
            h.ReadHeaderFormat(wav)
            Assert.Equal({2, 44100, 16}, {h.Channels, h.SampleRate, h.BitDepth})
            Assert.Equal(0.5, h.Duration, 6)
            Assert.Equal(section, whole.Skip(44).ToArray())

            ' An HTTP range from the middle of a sample frame
            s.Seek(44 + 40001, SeekOrigin.Begin)
            Assert.Equal(section.Skip(40001).ToArray(), ReadAll(s))
        End Using
    End Sub
End Class
