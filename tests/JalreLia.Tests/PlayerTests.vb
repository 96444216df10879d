''' <summary>
''' The local player (AudioPlayerDirectSound_Streamming) on the stand-in sound device, which appends
''' what it plays to the file named by JALRELIA_SOUND_CAPTURE.
''' </summary>
Public Class PlayerTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own temp directory, so the WAV, DSF and capture files of one
    ''' test never meet another's. Dispose deletes the directory with everything in it.
    ''' </summary>
    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "PlayerTests-" & Guid.NewGuid().ToString())
    Private ReadOnly CaptureFile As String = Path.Combine(Dir, "capture.raw")
    Private WithEvents Player As AudioPlayerDirectSound_Streamming
    Private NextTrack As String
    Private ReadOnly SongEnds As New List(Of String)

    Public Sub New()
        Directory.CreateDirectory(Dir)
        ' The variable is set before the player is constructed and cleared in Dispose, so the
        ' capture path is in place for this instance's player only.
        Environment.SetEnvironmentVariable("JALRELIA_SOUND_CAPTURE", CaptureFile)
        ' mCommon.cConfig is shared by every test in the process. Only the first instance creates
        ' it, and later ones see whatever DSDPlaybackMethod an earlier test left, which is why the
        ' DSD-to-PCM test sets it back.
        If mCommon.cConfig Is Nothing Then mCommon.cConfig = New Config(Path.Combine(Dir, "Config.xml"))
        Player = New AudioPlayerDirectSound_Streamming()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing comes before the recursive delete. The pause test shows that only after Closing
        ' can the played file be opened exclusively.
        Player.Closing()
        Environment.SetEnvironmentVariable("JALRELIA_SOUND_CAPTURE", Nothing)
        Directory.Delete(Dir, True)
    End Sub

    ''' <summary>
    ''' Answers the player's request for the next track with NextTrack at most once. Clearing it
    ''' means a later request gets nothing, so no more than one track follows the opened one.
    ''' </summary>
    Private Sub Player_PreLoadRequest() Handles Player.PreLoadRequest
        If NextTrack IsNot Nothing Then Player.PreLoad(NextTrack, 0, 0)
        NextTrack = Nothing
    End Sub

    ''' <summary>
    ''' Records every SongEnd argument in order. For example, the gapless test expects exactly
    ''' g.wav, and the mixed-format test expects exactly one empty string.
    ''' </summary>
    Private Sub Player_SongEnd(NextSongFilename As String) Handles Player.SongEnd
        SongEnds.Add(NextSongFilename)
    End Sub

    ''' <summary>Writes a WAV file of noise and returns its PCM bytes.</summary>
    Private Function WriteWav(name As String, rate As Integer, bits As Integer, seconds As Double) As Byte()
        ' The size is frames × bytes per sample × 2 channels, minus one for the VB upper bound.
        ' For example, 44100 Hz, 16 bits and 1.2 s give 52920 × 2 × 2 = 211680 bytes.
        Dim pcm = New Byte(CInt(rate * seconds) * (bits \ 8) * 2 - 1) {}
        ' The seed comes from rate, bits and name length, so the same arguments give the same
        ' noise on every run.
        Call New Random(rate + bits + name.Length).NextBytes(pcm)
        ' NAudio writes the RIFF header around the data, and the same pcm array is returned so the
        ' captured output can be compared byte for byte.
        Using w As New NAudio.Wave.WaveFileWriter(Path.Combine(Dir, name), New NAudio.Wave.WaveFormat(rate, bits, 2))
            w.Write(pcm, 0, pcm.Length)
        End Using
        Return pcm
    End Function

    ''' <summary>Writes a stereo DSD64 DSF file of noise.</summary>
    Private Function WriteDsf(name As String, seconds As Double) As String
        ' DSD64 runs at 2,822,400 one-bit samples per second per channel, so 1 s gives 2822400
        ' samples.
        Dim samples As Long = CLng(2822400 * seconds)
        ' Bytes per channel are rounded up to whole 4096-byte blocks. 2822400 \ 8 = 352800 bytes,
        ' and (352800 + 4095) \ 4096 = 87 blocks.
        Dim blocks = CInt((samples \ 8 + 4095) \ 4096)
        ' Two channels of those blocks, e.g. 87 × 4096 × 2 = 712704 bytes.
        Dim data = New Byte(blocks * 4096 * 2 - 1) {}
        Call New Random(7).NextBytes(data)
        Dim file = Path.Combine(Dir, name)
        Using w As New BinaryWriter(IO.File.Create(file))
            ' The DSD chunk holds its own size (28), the total file size (28 + 52-byte fmt +
            ' 12-byte data header + data) and a zero metadata offset.
            w.Write("DSD ".ToCharArray()) : w.Write(28L) : w.Write(28L + 52 + 12 + data.Length) : w.Write(0L)
            ' The fmt chunk is 52 bytes: version 1, format ID 0, channel type 2 and 2 channels.
            w.Write("fmt ".ToCharArray()) : w.Write(52L) : w.Write(1) : w.Write(0) : w.Write(2) : w.Write(2)
            ' 2822400 Hz, 1 bit per sample, the sample count per channel, 4096-byte blocks per
            ' channel and a reserved zero.
            w.Write(2822400) : w.Write(1) : w.Write(samples) : w.Write(4096) : w.Write(0)
            ' The data chunk's size counts its own 12-byte header.
            w.Write("data".ToCharArray()) : w.Write(12L + data.Length) : w.Write(data)
        End Using
        Return file
    End Function

    ''' <summary>
    ''' Disposes the source after copying it, so callers can pass a freshly built DOPStream inline.
    ''' </summary>
    Private Function ReadAll(s As Stream) As Byte()
        Using m As New MemoryStream()
            s.CopyTo(m)
            s.Dispose()
            Return m.ToArray()
        End Using
    End Function

    Private Function Captured() As Byte()
        ' OpenOrCreate gives an empty array before anything is played. FileShare.ReadWrite lets
        ' the read happen while the capture file may still be open for appending.
        Using f As New FileStream(CaptureFile, FileMode.OpenOrCreate, FileAccess.Read, FileShare.ReadWrite)
            Return ReadAll(f)
        End Using
    End Function

    ''' <summary>
    ''' Plays the file to its end, checking the position against the clock until a next track takes
    ''' over; returns the file playing at the end.
    ''' </summary>
    Private Function PlayToEnd(file As String, expectedFormat As String, seconds As Double, totalSeconds As Double) As String
        Player.Open(file, 0, 0)
        Assert.Equal(expectedFormat, Player.PlayFileFormattedString)
        ' The duration must match to two decimal places.
        Assert.Equal(seconds, Player.Duration, 2)
        Dim clock = Stopwatch.StartNew()
        Player.PlayAudio()
        Dim lastPos As Double = 0
        ' The value -1 means not measured yet. At the first nonzero position it becomes elapsed
        ' time minus position, the lag from PlayAudio to audible start.
        Dim startDelay As Double = -1
        Do Until Player.State = AudioStateFlags.Stopped
            Threading.Thread.Sleep(20)
            Dim pos = Player.CUrrentPosition
            Dim t = clock.Elapsed.TotalSeconds
            Assert.True(pos >= 0)
            ' Timing is checked only until the first SongEnd. After that the position may belong
            ' to the next track.
            If SongEnds.Count = 0 And pos > 0 Then
                ' The sound starts once the reader's start-up fill is done; from then on the position keeps time.
                If startDelay < 0 Then startDelay = t - pos
                Assert.True(pos >= lastPos, String.Format("position went back from {0} to {1}", lastPos, pos))
                ' For example, startDelay 0.15, t 0.66 and pos 0.5 give a drift of 0.01, inside
                ' ±0.08. The last 0.1 s of the track is not checked.
                If pos < seconds - 0.1 Then Assert.InRange(t - pos - startDelay, -0.08, 0.08)
                lastPos = pos
            End If
            ' Bounds the loop, so a player that never stops fails the test instead of hanging it.
            Assert.True(t < totalSeconds + 3, "playback did not end")
        Loop
        ' Read before StopAudio, so that after a preload it names the second file.
        PlayToEnd = Player.GetCurrentPlayingFilename
        ' As frmMain's UpdateUI does once the player has stopped by itself.
        Player.StopAudio()
        ' startDelay carries the same 0.08 s reading error as the positions above.
        Assert.InRange(clock.Elapsed.TotalSeconds - startDelay, totalSeconds - 0.08, totalSeconds + 0.3)
    End Function

    Private Sub AssertCapturedStartsWith(expected As Byte())
        Dim got = Captured()
        ' The length is checked first, because Take on a short capture would compare only part of
        ' expected. A longer capture is allowed.
        Assert.True(got.Length >= expected.Length, String.Format("captured {0} of {1} bytes", got.Length, expected.Length))
        Assert.True(expected.SequenceEqual(got.Take(expected.Length)), "captured bytes differ from the decoded PCM")
    End Sub

    <Fact>
    Public Sub PlaysAWavFileToTheEnd()
        Dim pcm = WriteWav("a.wav", 44100, 16, 1.2)
        PlayToEnd(Path.Combine(Dir, "a.wav"), "16bit 44.1kHz - PCM", 1.2, 1.2)
        AssertCapturedStartsWith(pcm)
    End Sub

    <Fact>
    Public Sub PlaysAFlacFileToTheEnd()
        Dim pcm = WriteWav("b.wav", 48000, 24, 1.1)
        ' FLAC is lossless, so the decoded capture must still equal the WAV's pcm.
        Process.Start("ffmpeg", String.Format("-v error -i ""{0}"" ""{1}""", Path.Combine(Dir, "b.wav"), Path.Combine(Dir, "b.flac"))).WaitForExit()
        PlayToEnd(Path.Combine(Dir, "b.flac"), "24bit 48kHz - PCM", 1.1, 1.1)
        AssertCapturedStartsWith(pcm)
    End Sub

    <Fact>
    Public Sub PlaysADsfFileAsDoP()
        ' The shared config is set before Open, which reads the DSD method.
        mCommon.cConfig.Values.DSDPlaybackMethod = Config.DSDPlaybackMethodEnum.DoP
        Dim file = WriteDsf("c.dsf", 1)
        ' With DoP, each 24-bit frame carries 16 DSD bits per channel, so 2822400 / 16 = 176400
        ' frames a second.
        PlayToEnd(file, "24bit 176.4kHz - DoP", 1, 1)
        ' The expected bytes come from a DOPStream on the same file, so the player's output must
        ' match that stream exactly.
        AssertCapturedStartsWith(ReadAll(New DOPStream(file)))
    End Sub

    <Fact>
    Public Sub PlaysADsfFileAsDsdToPcm()
        mCommon.cConfig.Values.DSDPlaybackMethod = Config.DSDPlaybackMethodEnum.DSDtoPCM
        Dim file = WriteDsf("d.dsf", 1)
        ' 2822400 / 32 = 88200 Hz.
        PlayToEnd(file, "24bit 88.2kHz - DSD to PCM", 1, 1)
        AssertCapturedStartsWith(ReadAll(New DOP2PCMStream(file)))
        ' Puts back DoP for the tests that run after this one on the shared config.
        mCommon.cConfig.Values.DSDPlaybackMethod = Config.DSDPlaybackMethodEnum.DoP
    End Sub

    <Fact>
    Public Sub PauseHoldsThePositionAndStopAndClosingRelease()
        WriteWav("e.wav", 44100, 16, 2)
        Dim file = Path.Combine(Dir, "e.wav")
        Player.Open(file, 0, 0)
        Player.PlayAudio()
        Threading.Thread.Sleep(500)
        Player.PauseAudio()
        Assert.True(Player.Paused)
        Dim held = Player.CUrrentPosition
        Threading.Thread.Sleep(400)
        ' Over 400 ms of pause, the position must not move at all.
        Assert.Equal(held, Player.CUrrentPosition)
        Player.PauseAudio()
        Dim resumed = Stopwatch.StartNew()
        Assert.True(Player.Playing)
        Threading.Thread.Sleep(400)
        ' After resuming, the position gained must equal the time since resume, from 0.05 s short
        ' to 0.01 s over.
        Assert.InRange(Player.CUrrentPosition - held - resumed.Elapsed.TotalSeconds, -0.05, 0.01)

        Player.StopAudio()
        Assert.True(Player.Stopped)
        Dim length = Captured().Length
        Threading.Thread.Sleep(100)
        ' No bytes may be appended after StopAudio.
        Assert.Equal(length, Captured().Length)
        Assert.Equal(0, Player.CUrrentPosition)
        Player.Closing()
        ' An exclusive ReadWrite open succeeds only if the player no longer holds the file.
        Using New FileStream(file, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
        End Using
    End Sub

    <Fact>
    Public Sub PreloadedTrackFollowsWithoutAGap()
        Dim first = WriteWav("f.wav", 44100, 16, 1)
        Dim second = WriteWav("g.wav", 44100, 16, 1.1)
        NextTrack = Path.Combine(Dir, "g.wav")
        ' The total of 2.1 s covers both tracks (1 s + 1.1 s) because the second follows within
        ' one play.
        Assert.Equal(Path.Combine(Dir, "g.wav"), PlayToEnd(Path.Combine(Dir, "f.wav"), "16bit 44.1kHz - PCM", 1, 2.1))
        Assert.Equal({Path.Combine(Dir, "g.wav")}, SongEnds)
        ' The first track's bytes are followed directly by the second's, with nothing between
        ' them.
        AssertCapturedStartsWith(first.Concat(second).ToArray())
    End Sub

    <Fact>
    Public Sub PreloadedTrackOfAnotherFormatEndsWithAnEmptySongEnd()
        Dim first = WriteWav("h.wav", 44100, 16, 1.1)
        Dim second = WriteWav("i.wav", 48000, 16, 1.1)
        NextTrack = Path.Combine(Dir, "i.wav")
        Player.Open(Path.Combine(Dir, "h.wav"), 0, 0)
        Player.PlayAudio()
        Dim clock = Stopwatch.StartNew()
        Do Until Player.State = AudioStateFlags.Stopped
            Threading.Thread.Sleep(20)
            ' The position must never reach the first track's 1.1 s length, and the loop is
            ' bounded at 4 s.
            Assert.True(Player.CUrrentPosition < 1.1 And clock.Elapsed.TotalSeconds < 4)
        Loop
        ' A 48 kHz track cannot follow the 44.1 kHz one, and the shown result is a single empty
        ' SongEnd.
        Assert.Equal({""}, SongEnds)

        ' As frmMain does on its next timer tick: the next track is opened and played anew.
        SongEnds.Clear()
        PlayToEnd(Path.Combine(Dir, "i.wav"), "16bit 48kHz - PCM", 1.1, 1.1)
        AssertCapturedStartsWith(first)
        Dim got = Captured()
        ' Searches after the first track for the second track's first four bytes, since other
        ' bytes may lie between the tracks. The range stops early enough for a whole second track
        ' to fit after the match.
        Dim at = Enumerable.Range(first.Length, got.Length - second.Length - first.Length).First(Function(i) got(i) = second(0) AndAlso got(i + 1) = second(1) AndAlso got(i + 2) = second(2) AndAlso got(i + 3) = second(3))
        ' Checks that the whole second track follows the point where its first four bytes were
        ' found.
        Assert.True(second.SequenceEqual(got.Skip(at).Take(second.Length)), "the next track was not played whole")
    End Sub

    <Fact>
    Public Sub MissingOrUnknownFilesAreRefused()
        Dim missing = Assert.ThrowsAny(Of Exception)(Sub() Player.Open(Path.Combine(Dir, "none.wav"), 0, 0))
        ' The message must be exactly the localised resource text.
        Assert.Equal(mCommon.rm.GetString("AudioPlayer.FileNotFound"), missing.Message)
        IO.File.WriteAllText(Path.Combine(Dir, "j.txt"), "text")
        Dim unknown = Assert.Throws(Of NotSupportedException)(Sub() Player.Open(Path.Combine(Dir, "j.txt"), 0, 0))
        ' StartsWith is used because the message may carry more text after the resource string.
        Assert.StartsWith(mCommon.rm.GetString("AudioPlayer.NotSupportedFileFormat"), unknown.Message)
    End Sub
End Class
