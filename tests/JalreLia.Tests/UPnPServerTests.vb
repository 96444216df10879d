Imports System.Net
Imports System.Xml

''' <summary>
''' The media server publishing a playlist, the search for renderers, the network controller and the
''' renderer playing a URI, all on loopback (Config's addresses set to 127.0.0.1).
''' </summary>
<Collection("UPnP")>
Public Class UPnPServerTests
    ''' <summary>
    ''' Every WAV and the Config.xml of these tests go under one temp folder, made unique per run by
    ''' a GUID in "N" format (hex digits without hyphens) and shared by all tests of the class.
    ''' </summary>
    Shared ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "upnp2-" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' xUnit builds a fresh instance for every test method, so the loopback settings are applied
    ''' again before each test.
    ''' </summary>
    Public Sub New()
        UseLoopback()
    End Sub

    ''' <summary>Before each test, as other tests may have put another Config in place.</summary>
    Friend Shared Sub UseLoopback()
        Directory.CreateDirectory(Dir)
        ' An existing Config is kept, not replaced; only its two addresses are overwritten below,
        ' so both server and search stay on 127.0.0.1.
        If mCommon.cConfig Is Nothing Then mCommon.cConfig = New Config(Path.Combine(Dir, "Config.xml"))
        mCommon.cConfig.Values.UPnPServerAddress = "127.0.0.1"
        mCommon.cConfig.Values.SSDPMulticastAddress = "127.0.0.1"
    End Sub

    ''' <summary>A 16-bit stereo WAV of the given length whose samples count up.</summary>
    Friend Shared Function MakeWav(name As String, seconds As Double, Optional rate As Integer = 8000) As String
        ' CInt rounds rate × seconds to whole frames: 8000 × 1 gives 8000 frames, 8000 × 0.1 gives
        ' 800.
        Dim frames = CInt(rate * seconds)
        Dim filename = Path.Combine(Dir, name)
        Using w As New BinaryWriter(File.Create(filename))
            ' The RIFF size field is the file length less its first 8 bytes: a 44-byte header plus
            ' frames × 4 data bytes, minus 8, gives 36 + frames × 4.
            w.Write("RIFF".ToCharArray) : w.Write(36 + frames * 4) : w.Write("WAVEfmt ".ToCharArray)
            ' PCM format 1, 2 channels, byte rate rate × 4 and block align 4, because each frame
            ' holds two 16-bit samples.
            w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(2)) : w.Write(rate) : w.Write(rate * 4) : w.Write(CShort(4)) : w.Write(CShort(16))
            w.Write("data".ToCharArray) : w.Write(frames * 4)
            For i = 0 To frames - 1
                ' Left sample i mod 30000, right its negation, so frames differ and a byte range
                ' can be matched to its place in the file. At frame 8000 the pair is 8000 and
                ' -8000.
                w.Write(CShort(i Mod 30000)) : w.Write(CShort(-(i Mod 30000)))
            Next
        End Using
        Return filename
    End Function

    Friend Shared Function Track(filename As String, Optional startTime As Double = 0, Optional duration As Double = 0) As PlaylistFormatter.TrackInfo_Type
        ' Duration is derived as data bytes over 32000 bytes per second, which holds only for
        ' MakeWav's 8000 Hz stereo 16-bit output. A 1 s file of 32044 bytes gives (32044 - 44) /
        ' 32000 = 1.
        If duration = 0 Then duration = (New FileInfo(filename).Length - 44) / 32000
        Return New PlaylistFormatter.TrackInfo_Type(filename, Path.GetFileNameWithoutExtension(filename), startTime, duration, mFileString.GetFileExtension(filename), New FileInfo(filename).Length, 8000, 16)
    End Function

    ''' <summary>Sends one SOAP action as a control point does and gives back the reply body.</summary>
    Friend Shared Function Soap(url As Uri, serviceType As String, action As String, args As String) As String
        Using wc As New WebClient
            wc.Headers.Add("SOAPACTION", """" & serviceType & "#" & action & """")
            wc.Headers.Add("Content-Type", "text/xml; charset=""utf-8""")
            ' The arguments are pasted into the envelope unescaped, so callers must pass
            ' well-formed XML. UploadString posts the body, and a non-success status such as a
            ' SOAP fault raises a WebException.
            Return wc.UploadString(url, "<?xml version=""1.0""?><s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/"" s:encodingStyle=""http://schemas.xmlsoap.org/soap/encoding/""><s:Body>" &
                                   "<u:" & action & " xmlns:u=""" & serviceType & """>" & args & "</u:" & action & "></s:Body></s:Envelope>")
        End Using
    End Function

    ''' <summary>The media server as frmMain.StartMediaServer starts it, with a playlist published.</summary>
    Friend Shared Function StartMediaServer(tracks As List(Of PlaylistFormatter.TrackInfo_Type), ByRef root As UPnPRootDevice) As UPnPHttpServer
        Dim server As New UPnPHttpServer
        ' The root device is built from the location the server reports once it has started, so
        ' the device's service URLs point to where it actually listens.
        server.StartServer(0)
        root = New UPnPRootDevice(server.GetLocationURI)
        root.SetAsMediaServer()
        server.SetImportantDevice(root, Nothing, New UPnPEventNotify(UPnPRootDevice.UPnPDeviceType_enum.MediaServer))
        ' The caller owns the returned server and must call StopServer; each test does so in
        ' Finally.
        root.ContentDirectory.CreatePlaylistContainerAndItems(server.GetLocationURI, tracks)
        Return server
    End Function

    ''' <summary>
    ''' Builds the control URL relative to the root's location and asks for up to 100 direct
    ''' children from index 0. It then deserializes the Result element, whose InnerText is the
    ''' DIDL-Lite document unescaped.
    ''' </summary>
    Private Shared Function Browse(root As UPnPRootDevice, objectID As String) As UPnPDIDL_Lite
        Dim url As New Uri(root.LocationURI, root.GetServiceURL(UPnPDevice.service.ServiceType_Enum.ContentDirectory, UPnPDevice.service.URLType_Enum.control))
        Dim reply As New XmlDocument
        reply.LoadXml(Soap(url, "urn:schemas-upnp-org:service:ContentDirectory:1", "Browse",
                           "<ObjectID>" & objectID & "</ObjectID><BrowseFlag>BrowseDirectChildren</BrowseFlag><Filter>*</Filter><StartingIndex>0</StartingIndex><RequestedCount>100</RequestedCount><SortCriteria></SortCriteria>"))
        Return UPnPDIDL_Lite.Deserialize(reply.GetElementsByTagName("Result")(0).InnerText)
    End Function

    <Fact>
    Public Sub BrowseListsThePublishedTracksAndTheirUrlsServeTheFileWithRange()
        Dim a = MakeWav("a.wav", 1), b = MakeWav("b.wav", 1)
        Dim root As UPnPRootDevice = Nothing
        Dim server = StartMediaServer(New List(Of PlaylistFormatter.TrackInfo_Type) From {Track(a), Track(b)}, root)
        Try
            ' A playlist edit builds the container again.
            root.ContentDirectory.CreatePlaylistContainerAndItems(server.GetLocationURI, New List(Of PlaylistFormatter.TrackInfo_Type) From {Track(a), Track(b)})
            ' A track has no children: the empty result is still a whole document.
            Assert.NotNull(Browse(root, "0/1/1I"))

            Dim top = Browse(root, "0")
            ' Single fails unless the root holds exactly one container, the playlist "0/1".
            Assert.Equal("0/1", top.containerList.Single().id)
            Dim items = Browse(root, "0/1").ItemList
            ' Titles are the file names without extension, in playlist order.
            Assert.Equal({"a", "b"}, items.Select(Function(i) i.title).ToArray)

            Dim request = DirectCast(WebRequest.Create(items(1).res.Value), HttpWebRequest)
            ' The range 100 to 199 is inclusive, so 100 bytes are asked for, starting inside the
            ' 44-byte header.
            request.AddRange(100, 199)
            Using response = DirectCast(request.GetResponse(), HttpWebResponse), ms As New MemoryStream
                response.GetResponseStream().CopyTo(ms)
                ' GetResponse would already have thrown on an error status; the check is that the
                ' range was honoured with 206 rather than a whole-file 200.
                Assert.Equal(HttpStatusCode.PartialContent, response.StatusCode)
                Assert.Equal(File.ReadAllBytes(b).Skip(100).Take(100).ToArray, ms.ToArray)
            End Using
        Finally
            server.StopServer()
        End Try
    End Sub

    <Fact>
    Public Sub TheAlbumsContainerListsEachAlbumWithOnlyItsOwnTracks()
        ' The album list is shared state, so it is emptied before and after this test.
        AlbumnInfo.AlbumnInfoList.Clear()
        For n = 0 To 10
            Directory.CreateDirectory(Path.Combine(Dir, "album" & n))
            MakeWav(Path.Combine("album" & n, "Track01.WAV"), 0.1) : MakeWav(Path.Combine("album" & n, "Track02.WAV"), 0.1)
            ' Each array has three slots for two tracks, slot 0 being empty or False, so the
            ' tracks sit at indexes 1 and 2.
            AlbumnInfo.AlbumnInfoList.Add(New AlbumnInfo.AlbumnInfo_Type With {.CDID = "CD" & n, .Title = "Album " & n, .HQAudioFormat = "24bit 96kHz",
                .FolderName = Path.Combine(Dir, "album" & n), .TrackCount = 2, .TrackbExtract = {False, True, True}, .TrackTitle = {"", "One", "Two"},
                .TrackStartTime = {0, 0, 0}, .TrackDuration = {0, 0.1, 0.1}, .TrackTime = {"", "00:00", "00:00"}, .TrackFileExtension = {"", "WAV", "WAV"}})
        Next
        Dim root As UPnPRootDevice = Nothing
        Dim server = StartMediaServer(New List(Of PlaylistFormatter.TrackInfo_Type), root)
        Try
            root.ContentDirectory.CreateMusicAlbumContainerAndItems(server.GetLocationURI)
            ' With albums published the root holds the albums container "0/0" beside the playlist
            ' "0/1". Sorting the ids makes the check independent of their order.
            Assert.Equal({"0/0", "0/1"}, Browse(root, "0").containerList.Select(Function(c) c.id).OrderBy(Function(id) id).ToArray)
            Assert.Equal(11, Browse(root, "0/0").containerList.Count)
            Dim tracks = Browse(root, "0/0/1").ItemList
            ' Album items are numbered from 0 inside their container, while playlist items start
            ' at "1I".
            Assert.Equal({"0/0/1/0I", "0/0/1/1I"}, tracks.Select(Function(i) i.id).ToArray)
            ' Each track of a "24bit 96kHz" album is announced so.
            Assert.Equal({"24", "24"}, tracks.Select(Function(i) i.res.bitsPerSample).ToArray)
            ' These values follow the album's HQAudioFormat text, not the 8000 Hz 16-bit files
            ' themselves.
            Assert.Equal({"96000", "96000"}, tracks.Select(Function(i) i.res.sampleFrequency).ToArray)
        Finally
            server.StopServer()
            AlbumnInfo.AlbumnInfoList.Clear()
        End Try
    End Sub

    <Fact>
    Public Sub DescriptionsAndIconsThatGetNoAnswerFailOnceEach()
        ' The listener accepts nothing and sends nothing, so every read against it can only end by
        ' timing out.
        Dim silent As New Sockets.TcpListener(IPAddress.Loopback, 0)
        silent.Start()
        Try
            Dim url As New Uri("http://127.0.0.1:" & CType(silent.LocalEndpoint, IPEndPoint).Port & "/description.xml")
            Dim textFails = 0, imageFails = 0
            Dim text As New AsyncTextReader With {.ReadTimeout = 300}, image As New AsyncImageReader With {.ReadTimeout = 300}
            ' Interlocked is used because ReadFail may be raised on other threads.
            AddHandler text.ReadFail, Sub(u, i) Threading.Interlocked.Increment(textFails)
            AddHandler image.ReadFail, Sub(u, i) Threading.Interlocked.Increment(imageFails)
            For i = 0 To 9
                text.LoadAsync(url, i)
                image.LoadImageAsync(url, i)
            Next
            Dim sw = Stopwatch.StartNew
            ' AndAlso binds tighter than OrElse, so the loop ends once both counts reach 10, or
            ' after 10 seconds.
            Do Until textFails >= 10 AndAlso imageFails >= 10 OrElse sw.Elapsed.TotalSeconds > 10
                Threading.Thread.Sleep(20)
            Loop
            ' Time for a second ReadFail of a request to come.
            Threading.Thread.Sleep(1000)
            ' Exactly 10 each: one ReadFail per request, none repeated during the extra second.
            Assert.Equal(10, textFails)
            Assert.Equal(10, imageFails)
        Finally
            silent.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ACueTrackIsServedAsItsWavTranscoding()
        Dim a = MakeWav("cue.wav", 3)
        Dim root As UPnPRootDevice = Nothing
        ' The second is a cut of a file named .mp3 (its name alone decides the type announced).
        Dim server = StartMediaServer(New List(Of PlaylistFormatter.TrackInfo_Type) From {Track(a, 1, 1), Track(MakeWav("cue.mp3", 3), 1, 1)}, root)
        Try
            Dim item = root.ContentDirectory.Content.Find("0/1/1I")
            ' The item URL carries the transcoding request with the cut's start and duration in
            ' seconds.
            Assert.EndsWith("?Trans=ConvertToWAV&StartTime=1&DurationTime=1", item.res.Value)
            Dim cut = root.ContentDirectory.Content.Find("0/1/2I")
            ' The .mp3 cut is announced as WAV, with the same size as the other 1-second cut.
            Assert.Equal({"http-get:*:audio/wav:*", item.res.size}, {cut.res.protocolInfo, cut.res.size})
            Dim wav = New WebClient().DownloadData(item.res.Value)
            Assert.Equal("RIFF", Text.Encoding.ASCII.GetString(wav, 0, 4))
            ' One second from 1 s on: 8000 frames of 4 bytes, the samples counting up from 8000.
            Assert.Equal(CLng(item.res.size), wav.Length)
            ' The data after the 44-byte header must equal the source from byte 44 + 32000 (1 s
            ' in) for 32000 bytes. The reply is therefore 32044 bytes, the size announced.
            Assert.Equal(File.ReadAllBytes(a).Skip(44 + 8000 * 4).Take(8000 * 4).ToArray, wav.Skip(44).ToArray)
        Finally
            server.StopServer()
        End Try
    End Sub

    <Fact>
    Public Sub TheSearchAsksForTheDeviceTypeItIsGiven()
        ' This socket stands where devices listen; ReuseAddress lets it share the port with others.
        Using device As New Sockets.UdpClient
            ' ReuseAddress has to be set before Bind to share port 1900.
            device.Client.SetSocketOption(Sockets.SocketOptionLevel.Socket, Sockets.SocketOptionName.ReuseAddress, True)
            device.Client.Bind(New IPEndPoint(IPAddress.Loopback, 1900))
            ' Receive throws after 3000 ms instead of hanging if no search arrives.
            device.Client.ReceiveTimeout = 3000
            Dim search As New UPnPSearchDevice
            Try
                search.SearchDevice(UPnPSearchDevice.SsdpSearchTrarget_Enum.MediaServer, 0, Nothing)
            Finally
                search.CloseSocket()
            End Try
            Dim from As New IPEndPoint(IPAddress.Any, 0)
            ' The datagram is already queued on the device socket, so it can be read after the
            ' search socket is closed.
            Assert.Contains("ST: urn:schemas-upnp-org:device:MediaServer:1" & vbCrLf, Text.Encoding.UTF8.GetString(device.Receive(from)))
        End Using
    End Sub

    <Fact>
    Public Sub ASearchReplyWithoutAnAbsoluteLocationIsDropped()
        ' The LOCATION value has no scheme, so it is not an absolute URI; the block ends with the
        ' blank line that closes HTTP headers.
        Dim reply = "HTTP/1.1 200 OK" & vbCrLf & "LOCATION: 127.0.0.1:5000/desc.xml" & vbCrLf & "ST: urn:schemas-upnp-org:device:MediaRenderer:1" & vbCrLf & vbCrLf
        Assert.Null(New UPnPSearchDevice().ParseSsdpResponse(reply))
    End Sub

    <Fact>
    Public Sub StoppingTheServerClosesItsConnections()
        Dim server As New UPnPHttpServer, connection As UPnPUserConnection = Nothing
        ' The connection is held here, as a thread answering it would hold it.
        AddHandler server.ClientConnected, Sub(ByRef c As UPnPUserConnection) connection = c
        server.StartServer(0)
        Using tcp As New Sockets.TcpClient("127.0.0.1", server.Port)
            tcp.ReceiveTimeout = 3000
            Dim accepted = Stopwatch.StartNew()
            ' Waits up to 3 s for the handler to have received the connection before stopping.
            Do Until connection IsNot Nothing OrElse accepted.ElapsedMilliseconds > 3000 : Threading.Thread.Sleep(10) : Loop
            server.StopServer()
            ' The server's side is closed, so the client reads the end of the stream.
            Assert.Equal(0, tcp.GetStream().Read(New Byte(0) {}, 0, 1))
        End Using
    End Sub
End Class
