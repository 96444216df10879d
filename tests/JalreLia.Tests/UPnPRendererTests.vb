Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Xml

''' <summary>
''' The renderer started as frmMain.StartMediaRenderer does, on 127.0.0.1 with SSDP kept on it too,
''' and a PlayControl handler that does what frmMain's timer job does with the wait handles.
''' </summary>
Public Class UPnPRendererFixture
    Implements IDisposable
    ''' <summary>
    ''' The fixture is built once for the whole UPnPRendererTests class, so these members and the
    ''' renderer's transport state carry over from one test to the next.
    ''' </summary>
    Public Server As UPnPHttpServer
    Public Player As UPnPNetworkPlayer
    Public Events As UPnPEventNotify
    Public SSDP As UPnPSSDP
    ''' <summary>
    ''' Every command OnPlayControl receives, in arrival order. The tests look at the last one.
    ''' </summary>
    Public Commands As New List(Of UPnPHttpServer.PlayControlCommand_enum)
    ''' <summary>
    ''' The message OnPlayControl hands back for PLAY. An empty string lets Play succeed.
    ''' AFailedPlayIsAnsweredWithItsUPnPError sets it and resets it in Finally.
    ''' </summary>
    Public PlayError As String = ""

    Public Sub New()
        ' The config is created in a fresh temp path only if no earlier test created one.
        If mCommon.cConfig Is Nothing Then mCommon.cConfig = New Config(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString(), "Config.xml"))
        mCommon.cConfig.Values.UPnPServerAddress = "127.0.0.1"
        mCommon.cConfig.Values.SSDPMulticastAddress = "127.0.0.1"
        Server = New UPnPHttpServer
        Player = New UPnPNetworkPlayer(Nothing, Nothing)
        Events = New UPnPEventNotify(UPnPRootDevice.UPnPDeviceType_enum.MediaRenderer)
        ' The server needs the device before it starts. Only after StartServer is there a location
        ' URI to give back to the player.
        Server.SetImportantDevice(Player.MyRenderer, Player, Events)
        Server.StartServer(0)
        Player.SetLocationURI(Server.GetLocationURI)
        ' SSDP for the renderer device, closed in Dispose.
        SSDP = New UPnPSSDP(Player.MyRenderer)
        ' Server is not declared WithEvents here, so the handler is attached by hand.
        AddHandler Server.PlayControl, AddressOf OnPlayControl
    End Sub

    Private Sub OnPlayControl(command As UPnPHttpServer.PlayControlCommand_enum)
        Commands.Add(command)
        Select Case command
            Case UPnPHttpServer.PlayControlCommand_enum.PLAY
                ' The error message is set before the handle is released. A non-empty message
                ' comes back as a SOAP fault: HTTP 500 with the code as errorCode.
                UPnPCommon.PlayControl_ErrorMessage = PlayError
                UPnPCommon.PlayControl_WaitHandle.Set()
            Case UPnPHttpServer.PlayControlCommand_enum.PAUSE
                UPnPCommon.PauseControl_WaitHandle.Set()
            Case UPnPHttpServer.PlayControlCommand_enum.STOP
                UPnPCommon.StopControl_WaitHandle.Set()
        End Select
    End Sub

    Public Function Url(path As String) As Uri
        ' Resolves path against the location URI, so a path starting with "/" replaces the
        ' location's path.
        Return New Uri(Server.GetLocationURI, path)
    End Function

    ''' <summary>Posts a SOAP action the way a control point does; returns the HTTP status and body.</summary>
    Public Function Soap(service As String, action As String, args As String, Optional chunked As Boolean = False) As Tuple(Of Integer, XmlDocument)
        ' For example, "AVTransport" becomes urn:schemas-upnp-org:service:AVTransport:1.
        Dim serviceType = "urn:schemas-upnp-org:service:" & service & ":1"
        ' InstanceID 0 always comes first, with the caller's arguments after it, inside the action
        ' element.
        Dim body = "<?xml version=""1.0""?><s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/"" s:encodingStyle=""http://schemas.xmlsoap.org/soap/encoding/""><s:Body>" &
                   "<u:" & action & " xmlns:u=""" & serviceType & """><InstanceID>0</InstanceID>" & args & "</u:" & action & "></s:Body></s:Envelope>"
        ' The control URL follows the service/UUID/control.xml layout that this renderer serves.
        Dim req As HttpWebRequest = WebRequest.Create(Url(service & "/" & Player.MyRenderer.UUID & "/control.xml"))
        req.Method = "POST"
        req.ContentType = "text/xml; charset=""utf-8"""
        ' SOAPACTION carries the quoted serviceType#action that a control point sends.
        req.Headers.Add("SOAPACTION", """" & serviceType & "#" & action & """")
        ' With chunked set, the body is sent in chunks without a Content-Length, so the server
        ' must read chunked requests.
        req.SendChunked = chunked
        Dim bytes = Encoding.UTF8.GetBytes(body)
        Using s = req.GetRequestStream() : s.Write(bytes, 0, bytes.Length) : End Using
        Dim resp As HttpWebResponse
        Try
            resp = req.GetResponse()
        Catch ex As WebException When ex.Response IsNot Nothing
            resp = ex.Response
        End Try
        Dim doc As New XmlDocument
        ' Every reply must be XML, faults included, or LoadXml throws.
        Using r As New StreamReader(resp.GetResponseStream()) : doc.LoadXml(r.ReadToEnd()) : End Using
        Return Tuple.Create(CInt(resp.StatusCode), doc)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Runs once after the last test of the class.
        SSDP.CloseSocket()
        Server.StopServer()
    End Sub
End Class

''' <summary>
''' This puts the class in the same xUnit collection as UPnPRendererPlayerTests, so they never run
''' in parallel and never share the config and UPnPCommon wait handles at the same time.
''' </summary>
<Collection("UPnP")>
Public Class UPnPRendererTests
    Implements IClassFixture(Of UPnPRendererFixture)
    Private ReadOnly R As UPnPRendererFixture

    Public Sub New(fixture As UPnPRendererFixture)
        R = fixture
    End Sub

    ''' <summary>
    ''' Takes the first element with that tag name in document order.
    ''' </summary>
    Private Shared Function Value(doc As XmlDocument, name As String) As String
        Return doc.GetElementsByTagName(name)(0).InnerText
    End Function

    <Fact>
    Public Sub MSearchOnTheSSDPAddressIsAnswered()
        Using udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            ' With a 3 s receive timeout, a missing reply makes Receive throw instead of blocking
            ' the test.
            udp.Client.ReceiveTimeout = 3000
            Dim msg = Encoding.ASCII.GetBytes("M-SEARCH * HTTP/1.1" & vbCrLf & "HOST: 127.0.0.1:1900" & vbCrLf & "MAN: ""ssdp:discover""" & vbCrLf & "MX: 1" & vbCrLf & "ST: ssdp:all" & vbCrLf & vbCrLf)
            ' Sent unicast to port 1900 on loopback, where the fixture's SSDP listens.
            udp.Send(msg, msg.Length, New IPEndPoint(IPAddress.Loopback, 1900))
            Dim from As New IPEndPoint(IPAddress.Any, 0)
            Dim reply As String
            ' ssdp:all can draw several replies, so they are read until one names this renderer's
            ' location URI.
            Do
                reply = Encoding.UTF8.GetString(udp.Receive(from))
            Loop Until reply.Contains(R.Server.GetLocationURI.ToString)
            Assert.StartsWith("HTTP/1.1 200 OK", reply)
            Assert.Contains("ST: urn:schemas-upnp-org:device:MediaRenderer:1", reply)
        End Using
    End Sub

    <Fact>
    Public Sub ASearchReplyIsReadWhateverTheOrderOfItsLines()
        ' LOCATION comes after ST here, so the parser must not depend on line order.
        Dim reply = "HTTP/1.1 200 OK" & vbCrLf & "ST: urn:schemas-upnp-org:device:MediaRenderer:1" & vbCrLf & "LOCATION: http://127.0.0.1:5000/desc.xml" & vbCrLf & vbCrLf
        Dim parsed = R.SSDP.ParseSsdpResponse(reply)
        Assert.Equal(New Uri("http://127.0.0.1:5000/desc.xml"), parsed.Item1)
        Assert.Equal(UPnPSSDP.SsdpSearchTrarget_Enum.MediaRenderer, parsed.Item2)
    End Sub

    <Fact>
    Public Sub AServiceTheDeviceLacksHasNoURL()
        ' The renderer has no ContentDirectory service, so no URL exists for one.
        Assert.Null(R.Player.MyRenderer.GetServiceURL(UPnPDevice.service.ServiceType_Enum.ContentDirectory, UPnPDevice.service.URLType_Enum.control))
    End Sub

    <Fact>
    Public Sub DescriptionSCPDsAndIconsAreServed()
        Using web As New WebClient
            Dim desc As New XmlDocument
            desc.LoadXml(web.DownloadString(R.Url("/")))
            Assert.Equal("urn:schemas-upnp-org:device:MediaRenderer:1", Value(desc, "deviceType"))
            Dim scpds = desc.GetElementsByTagName("SCPDURL")
            ' Each of the three SCPDs must define at least one action.
            Assert.Equal(3, scpds.Count)
            For Each node As XmlNode In scpds
                Dim scpd As New XmlDocument
                scpd.LoadXml(web.DownloadString(R.Url(node.InnerText)))
                Assert.True(scpd.GetElementsByTagName("action").Count > 0, node.InnerText)
            Next
            For Each node As XmlNode In desc.GetElementsByTagName("url")
                Dim png = web.DownloadData(R.Url(node.InnerText))
                ' Checks the first two bytes of the PNG signature.
                Assert.Equal(&H89, png(0))
                Assert.Equal(AscW("P"c), png(1))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub TransportActionsAreAnsweredAndPlayControlIsRaised()
        Dim uri = "http://127.0.0.1:9/a.flac", nextUri = "http://127.0.0.1:9/b.flac"
        ' The metadata is sent escaped and must come back as the plain text <DIDL-Lite/>.
        Assert.Equal(200, R.Soap("AVTransport", "SetAVTransportURI", "<CurrentURI>" & uri & "</CurrentURI><CurrentURIMetaData>&lt;DIDL-Lite/&gt;</CurrentURIMetaData>", chunked:=True).Item1)
        Assert.Equal(200, R.Soap("AVTransport", "SetNextAVTransportURI", "<NextURI>" & nextUri & "</NextURI><NextURIMetaData></NextURIMetaData>").Item1)
        Dim media = R.Soap("AVTransport", "GetMediaInfo", "").Item2
        Assert.Equal(uri, Value(media, "CurrentURI"))
        Assert.Equal("<DIDL-Lite/>", Value(media, "CurrentURIMetaData"))
        Assert.Equal(nextUri, Value(media, "NextURI"))

        ' Play must raise PLAY, and the transport state then reads PLAYING, then PAUSED_PLAYBACK
        ' after Pause, then STOPPED after Stop.
        R.Soap("AVTransport", "Play", "<Speed>1</Speed>")
        Assert.Equal(UPnPHttpServer.PlayControlCommand_enum.PLAY, R.Commands.Last)
        Assert.Equal("PLAYING", Value(R.Soap("AVTransport", "GetTransportInfo", "").Item2, "CurrentTransportState"))
        R.Soap("AVTransport", "Pause", "")
        Assert.Equal("PAUSED_PLAYBACK", Value(R.Soap("AVTransport", "GetTransportInfo", "").Item2, "CurrentTransportState"))
        Dim position = R.Soap("AVTransport", "GetPositionInfo", "").Item2
        Assert.Equal(uri, Value(position, "TrackURI"))
        ' With a single URI set, the track number is 1.
        Assert.Equal("1", Value(position, "Track"))
        R.Soap("AVTransport", "Stop", "")
        Assert.Equal(UPnPHttpServer.PlayControlCommand_enum.STOP, R.Commands.Last)
        Assert.Equal("STOPPED", Value(R.Soap("AVTransport", "GetTransportInfo", "").Item2, "CurrentTransportState"))
    End Sub

    <Fact>
    Public Sub AFailedPlayIsAnsweredWithItsUPnPError()
        ' The fixture is shared, so the error is cleared in Finally, letting Play succeed in the
        ' other tests.
        R.PlayError = "701 Transition not available"
        Try
            Dim reply = R.Soap("AVTransport", "Play", "<Speed>1</Speed>")
            Assert.Equal(500, reply.Item1)
            Assert.Equal("701", Value(reply.Item2, "errorCode"))
        Finally
            R.PlayError = ""
        End Try
    End Sub

    <Fact>
    Public Sub RenderingControlAndConnectionManagerActionsAreAnswered()
        Assert.Equal("100", Value(R.Soap("RenderingControl", "GetVolume", "<Channel>Master</Channel>").Item2, "CurrentVolume"))
        Assert.Equal(200, R.Soap("RenderingControl", "SetMute", "<Channel>Master</Channel><DesiredMute>0</DesiredMute>").Item1)
        Dim protocols = R.Soap("ConnectionManager", "GetProtocolInfo", "").Item2
        Assert.Contains("http-get:*:audio/flac:*", Value(protocols, "Sink"))
        Assert.Equal("", Value(protocols, "Source"))
        Assert.Equal("0", Value(R.Soap("ConnectionManager", "GetCurrentConnectionIDs", "").Item2, "ConnectionIDs"))
    End Sub

    <Fact>
    Public Sub SubscriberGetsASIDAndANotifyAfterAChange()
        ' Port 0 lets the system pick a free port for the event sink. The callback URL is built
        ' from that port.
        Dim sink As New TcpListener(IPAddress.Loopback, 0)
        sink.Start()
        Try
            Dim callback = "http://127.0.0.1:" & CType(sink.LocalEndpoint, IPEndPoint).Port & "/event"
            Dim sid As String
            Using tcp As New TcpClient("127.0.0.1", R.Server.Port)
                Dim path = R.Player.MyRenderer.GetServiceURL(UPnPDevice.service.ServiceType_Enum.AVTransport, UPnPDevice.service.URLType_Enum.event)
                ' A raw SUBSCRIBE with CALLBACK, NT and TIMEOUT headers. ReadToEnd returns only
                ' once the server closes the connection.
                Dim req = Encoding.ASCII.GetBytes("SUBSCRIBE " & path & " HTTP/1.1" & vbCrLf & "HOST: 127.0.0.1" & vbCrLf & "CALLBACK: <" & callback & ">" & vbCrLf & "NT: upnp:event" & vbCrLf & "TIMEOUT: Second-1800" & vbCrLf & vbCrLf)
                tcp.GetStream().Write(req, 0, req.Length)
                Dim reply = New StreamReader(tcp.GetStream()).ReadToEnd()
                Assert.StartsWith("HTTP/1.1 200 OK", reply)
                ' Keeps the whole "SID: uuid:" line. The next NOTIFY must contain it as a header.
                sid = reply.Split({vbCrLf}, StringSplitOptions.None).First(Function(l) l.StartsWith("SID: uuid:"))
            End Using
            ' The first NOTIFY, sent after subscribing, has SEQ 0. A change then gives SEQ 1.
            Assert.Contains("SEQ: 0", ReadNotify(sink))
            R.Soap("AVTransport", "SetAVTransportURI", "<CurrentURI>http://127.0.0.1:9/c.wav</CurrentURI><CurrentURIMetaData></CurrentURIMetaData>")
            Dim change = ReadNotify(sink)
            Assert.Contains(sid, change)
            Assert.Contains("SEQ: 1", change)
            ' LastChange is XML escaped inside the propertyset, hence the &lt; and &gt; forms.
            Assert.Contains("&lt;AVTransportURI val=""http://127.0.0.1:9/c.wav""/&gt;", change)

            ' A URI with a plain query: the Event in LastChange parses and gives it back whole.
            Dim query = "http://127.0.0.1:9/d.wav?Trans=NONE&StartTime=0"
            ' The & in the query is escaped for the SOAP body. LastChange must carry it so that it
            ' parses and gives the URI back whole.
            R.Soap("AVTransport", "SetAVTransportURI", "<CurrentURI>" & Global.System.Security.SecurityElement.Escape(query) & "</CurrentURI><CurrentURIMetaData></CurrentURIMetaData>")
            change = ReadNotify(sink)
            Dim propertyset As New XmlDocument, lastChange As New XmlDocument
            ' Skips the HTTP head to reach the XML body.
            propertyset.LoadXml(change.Substring(change.IndexOf("<?xml")))
            ' The LastChange value is itself an XML document and is parsed on its own.
            lastChange.LoadXml(Value(propertyset, "LastChange"))
            Assert.Equal(query, lastChange.GetElementsByTagName("AVTransportURI")(0).Attributes("val").Value)
        Finally
            sink.Stop()
        End Try
    End Sub

    ''' <summary>Accepts one NOTIFY on the event sink and answers it; returns its head and body.</summary>
    Private Shared Function ReadNotify(sink As TcpListener) As String
        ' The accept is asynchronous, so Wait can fail the test after 5 s instead of blocking
        ' forever.
        Dim accept = sink.AcceptTcpClientAsync()
        Assert.True(accept.Wait(5000), "no NOTIFY")
        Using c = accept.Result
            c.ReceiveTimeout = 5000
            Dim s = c.GetStream(), text As New StringBuilder, buf(8191) As Byte
            Do
                Dim n = s.Read(buf, 0, buf.Length)
                If n = 0 Then Exit Do
                text.Append(Encoding.UTF8.GetString(buf, 0, n))
            Loop Until text.ToString.Contains("</e:propertyset>")
            ' A 200 with an empty body answers the NOTIFY.
            Dim ok = Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf)
            s.Write(ok, 0, ok.Length)
            Return text.ToString
        End Using
    End Function
End Class
