Imports JalreLia

Public Class FormatsTests
    ''' <summary>
    ''' A unique folder under the temporary directory; the tests here do not delete it.
    ''' </summary>
    Private Shared Function NewTempDir() As String
        Dim dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    Private Shared Sub Ffmpeg(args As String)
        ' -y lets ffmpeg overwrite without asking, and with UseShellExecute off the executable is
        ' found on PATH and run directly.
        Dim psi As New Diagnostics.ProcessStartInfo("ffmpeg", "-v error -y " & args) With {.UseShellExecute = False}
        Using p = Diagnostics.Process.Start(psi)
            p.WaitForExit()
            ' A non-zero exit fails the test here, before any reader sees a missing or partial
            ' file.
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub

    <Fact>
    Public Sub FlacHeaderGivesChannelsRateBitsAndDuration()
        Dim f = Path.Combine(NewTempDir(), "x.flac")
        ' A 1.5 s sine at 96 kHz in stereo from 32-bit samples; the test expects the FLAC header
        ' to record 24 bits for this input.
        Ffmpeg("-f lavfi -i sine=frequency=1000:duration=1.5 -ac 2 -ar 96000 -sample_fmt s32 """ & f & """")
        Dim reader As New FlacBasicFormatReader
        reader.ReadMetadata(f)
        Assert.Equal(2, reader.Channels)
        Assert.Equal(96000, reader.SampleRate)
        Assert.Equal(24, reader.BitsPerSample)
        ' The duration is compared to three decimals because it comes from the sample count and
        ' rate in the header.
        Assert.Equal(1.5, reader.Duration, 3)
    End Sub

    ''' <summary>The callers drop a file whose Channels is not 2; one that cannot be read has none.</summary>
    <Fact>
    Public Sub MonoFlacShowsOneChannelAndAMissingFileNone()
        Dim dir = NewTempDir()
        Dim f = Path.Combine(dir, "mono.flac")
        Ffmpeg("-f lavfi -i sine=duration=0.2 -ac 1 -ar 44100 -sample_fmt s16 """ & f & """")
        Dim reader As New FlacBasicFormatReader
        reader.ReadMetadata(f)
        Assert.Equal(1, reader.Channels)
        ' The same reader is reused on a missing file: Channels must fall back to 0 and not keep
        ' the 1 from the file before.
        reader.ReadMetadata(Path.Combine(dir, "none.flac"))
        Assert.Equal(0, reader.Channels)
    End Sub

    <Fact>
    Public Sub CueSheetBesideItsAudioGivesOneTrackALine()
        Dim dir = NewTempDir()
        Dim audio = Path.Combine(dir, "album.flac")
        Ffmpeg("-f lavfi -i sine=duration=10 -ac 2 -ar 44100 -sample_fmt s16 """ & audio & """")
        Dim cue = Path.Combine(dir, "album.cue")
        ' Joined with CRLF and written as UTF-8 without a byte-order mark; the first title is
        ' non-ASCII to check that the parser reads UTF-8.
        File.WriteAllText(cue, String.Join(vbCrLf, {
            "REM GENRE Pop", "REM DATE 1998", "PERFORMER ""Someone""", "TITLE ""The Album""",
            "FILE ""album.flac"" WAVE",
            "  TRACK 01 AUDIO", "    TITLE ""첫 곡""", "    INDEX 01 00:00:00",
            "  TRACK 02 AUDIO", "    TITLE ""Second""", "    INDEX 00 00:03:00", "    INDEX 01 00:03:30",
            "  TRACK 03 AUDIO", "    TITLE ""Third""", "    INDEX 01 00:07:00"}), New Text.UTF8Encoding(False))

        Dim parser As New CueSheetParser(cue)
        Dim flac As New FlacBasicFormatReader
        flac.ReadMetadata(audio)
        ' The audio's length is needed because the last track has no following INDEX to end it.
        Dim tracks = parser.GetTalvirenCueSheetResult(flac.Duration)

        ' Tracks holds the three TRACK entries of the sheet.
        Assert.Equal(3, parser.Tracks.Count)
        Assert.Equal("첫 곡", tracks(0).Title)
        ' Worked example: INDEX times are mm:ss:ff at 75 frames a second, so 00:03:30 is 3 + 30/75
        ' = 3.4 s; the INDEX 00 at 3.0 s is not the start.
        Assert.Equal(3.4, tracks(1).StartTime, 6)
        ' Track 2 runs up to track 3's INDEX 01 at 7 s: 7 - 3.4 = 3.6 s.
        Assert.Equal(3.6, tracks(1).Duration, 6)
        Assert.Equal(7.0, tracks(1).LastTime, 6)
        ' The last track ends at the FLAC's measured 10 s: 10 - 7 = 3 s, hence only three
        ' decimals.
        Assert.Equal(3.0, tracks(2).Duration, 3)
        ' The key is asked for in lower case and still finds the REM DATE line.
        Assert.Equal("1998", parser.MatchComment("date"))
        ' Starts 0, 3 and 7 s plus the 2 s lead-in: digit sums 2 + 5 + 9 = 16; 10 s; 3 tracks.
        Assert.Equal("10000a03", parser.CalculateCDDBdiscID())
    End Sub

    <Fact>
    Public Sub PlaylistEntrySurvivesEncodeDecodeAndThePlsFile()
        ' Characters that could break the encoded line or the XML around it: &, =, quotes, angle
        ' brackets and spaces; the size exceeds Int32 so it needs a Long.
        Dim track As New PlaylistFormatter.TrackInfo_Type("/music/A & B/01 x=y.flac", "Tom & ""Jerry"" <1>", 3.4, 183.25, "FLAC", 12345678901, 96000, 24)
        Dim entries As New List(Of String) From {PlaylistFormatter.Encode(track)}

        ' The .pls file is an XmlSerializer List(Of String), as frmMain.SavePlayList writes it.
        Dim pls = Path.Combine(NewTempDir(), "x.pls")
        ' The serializer is made for List(Of String), the type that frmMain.SavePlayList writes.
        Dim xs As New Xml.Serialization.XmlSerializer(entries.GetType)
        Using w As New StreamWriter(pls)
            xs.Serialize(w, entries)
        End Using
        Dim readBack As List(Of String)
        Using r As New StreamReader(pls)
            readBack = CType(xs.Deserialize(r), List(Of String))
        End Using

        ' Decoded from the string that came back through XML, so escaping in both the encoding and
        ' the XML is checked.
        Dim t = PlaylistFormatter.Decode(readBack(0))
        ' isPartialFormat marks an entry that carries the fields beyond the path.
        Assert.True(t.isPartialFormat)
        Assert.Equal(track.Filepath, t.Filepath)
        Assert.Equal(track.Title, t.Title)
        Assert.Equal(3.4, t.StartTime)
        Assert.Equal(183.25, t.Duration)
        Assert.Equal("FLAC", t.FileType)
        Assert.Equal(12345678901L, t.Filesize)
        Assert.Equal(96000, t.SampleRate)
        Assert.Equal(24, t.BitPerSample)

        ' A bare path with no encoded fields still decodes: the whole text is the path,
        ' isPartialFormat is False and the duration is 0.
        Dim bare = PlaylistFormatter.Decode("/music/01 Song.wav")
        Assert.False(bare.isPartialFormat)
        Assert.Equal("/music/01 Song.wav", bare.Filepath)
        Assert.Equal(0.0, bare.Duration)
    End Sub

    ''' <summary>
    ''' The XML is built by strings, so artist and title must hold no XML special characters; the
    ''' track arrays carry an empty entry at index 0, giving TrackCount + 1 entries.
    ''' </summary>
    Private Shared Sub WriteAlbumnInfo(folder As String, artist As String, title As String)
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "AlbumnInfo.xml"),
            "<?xml version=""1.0""?><AlbumnInfo_Type><CDID>CD1</CDID><Artist>" & artist & "</Artist><Title>" & title & "</Title>" &
            "<HQAudioFormat>24bit 96kHz</HQAudioFormat><bMusicCenterFormat>true</bMusicCenterFormat><TrackCount>2</TrackCount>" &
            "<TrackTitle><string /><string>One</string><string>Two</string></TrackTitle>" &
            "<TrackbExtract><boolean>false</boolean><boolean>true</boolean><boolean>true</boolean></TrackbExtract>" &
            "<TrackFileExtension><string /><string>FLAC</string><string>FLAC</string></TrackFileExtension></AlbumnInfo_Type>")
    End Sub

    <Fact>
    Public Sub AlbumnInfoLoadReadsTheTitles()
        Dim folder = Path.Combine(NewTempDir(), "Album")
        WriteAlbumnInfo(folder, "Artist", "Album Title")
        Dim data As New AlbumnInfo.AlbumnInfo_Type
        Assert.True(AlbumnInfo.Load(Path.Combine(folder, "AlbumnInfo.xml"), data, ""))
        Assert.Equal("Artist", data.Artist)
        Assert.Equal("Album Title", data.Title)
        ' Index 2 is the second track because index 0 is the empty entry.
        Assert.Equal("Two", data.TrackTitle(2))
        ' The name is Track plus the two-digit number plus the extension from
        ' TrackFileExtension(2).
        Assert.Equal("Track02.FLAC", data.GetTrackFileName(2))
        ' FolderName is set by Load to the folder of the XML file.
        Assert.Equal(folder, data.FolderName)
        ' A missing file makes Load return False.
        Assert.False(AlbumnInfo.Load(Path.Combine(folder, "none.xml"), data, ""))
    End Sub

    <Fact>
    Public Sub MusicFolderScanReadListsEveryAlbumUnderTheFolder()
        Dim root = NewTempDir()
        WriteAlbumnInfo(Path.Combine(root, "b"), "Zed", "Later")
        ' One album sits two levels down, so the scan must walk subfolders.
        WriteAlbumnInfo(Path.Combine(root, "a", "deeper"), "Abba", "Gold")
        Dim count As Integer
        Dim info As New AlbumnInfo
        info.MusicFolderScanRead(root, "", New Windows.Forms.ProgressBar, False, Nothing, count, True)
        ' AlbumnInfoList is Shared, so it is sorted through the class; by artist, Abba comes
        ' before Zed.
        AlbumnInfo.AlbumnInfoList.Sort(AddressOf AlbumnInfo.CompareByArtist)
        Assert.Equal(2, count)
        Assert.Equal(2, AlbumnInfo.AlbumnCount)
        Assert.Equal("Gold", AlbumnInfo.AlbumnInfoList(0).Title)
        Assert.True(info.GetFolderAccessRight(root))
        info.Clear()
    End Sub
End Class
