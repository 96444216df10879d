' Answers and advertises SSDP for one local UPnP root device, and can also fetch other devices'
' descriptions. The constructor stores the device and opens a socket on UDP port 1900. That
' socket's asynchronous receive loop (SsdpResponse re-arming itself) answers M-SEARCH requests,
' each reply on its own thread. A second, send-only socket on a system-chosen port carries the
' multicast NOTIFY messages. After byebye then alive announcements, a timer repeats the alive set
' at half the device's max-age until CloseSocket says byebye and tears both sockets down; its
' setting of SsdpResponseSocket to Nothing is what stops the receive loop and pending replies.
' Fetched description XML becomes UPnPRootDevice objects collected in UpnpRootDeviceList.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading


Public Class UPnPSSDP
    ''' <summary>
    ''' Supplies the message texts, and the type, service and UUID values that incoming searches are
    ''' matched against.
    ''' </summary>
    Dim MyRootDevice As UPnPRootDevice
    Dim LastestNotifyTime As DateTime
    ''' <summary>
    ''' Member names are put verbatim into ST strings and searched for case-sensitively in received
    ''' text, so renaming a member changes what is sent and matched.
    ''' </summary>
    Enum SsdpSearchTrarget_Enum
        none
        all
        rootdevice
        MediaServer
        MediaRenderer
        MediaController
    End Enum
    ''' <summary>
    ''' Builds an M-SEARCH datagram addressed to authority (host:port text). Any target other than
    ''' all, including none and rootdevice, becomes a device URN from the enum name. For example,
    ''' MediaServer gives "ST: urn:schemas-upnp-org:device:MediaServer:1". MX is fixed at 1 second,
    ''' and the trailing blank line ends the header block.
    ''' </summary>
    Public Function MakeSsdpRequest(authority As String, searchTarget As SsdpSearchTrarget_Enum) As Byte()
        Dim s As String

        s = "M-SEARCH * HTTP/1.1" & vbCrLf &
        "HOST: " & authority & vbCrLf

        Select Case searchTarget
            Case SsdpSearchTrarget_Enum.all
                s = s + "ST: ssdp:all" & vbCrLf
            Case Else
                s = s & "ST: urn:schemas-upnp-org:device:" & searchTarget.ToString & ":1" & vbCrLf
        End Select

        s = s &
                "MAN: ""ssdp:discover""" & vbCrLf &
                    "MX: 1" & vbCrLf & vbCrLf

        Return System.Text.Encoding.UTF8.GetBytes(s)
    End Function
    Dim SsdpResultReceive As HashSet(Of Tuple(Of Uri, SsdpSearchTrarget_Enum))
    ''' <summary>
    ''' Resets the result list and starts a description fetch for each collected location. It then
    ''' waits about 1.2 s (12 × 100 ms) while pumping window messages, so ReadComplete events can
    ''' add devices.
    ''' </summary>
    Public Function SearchDevice(Target As SsdpSearchTrarget_Enum) As List(Of UPnPRootDevice)
        SsdpResultReceive = New HashSet(Of Tuple(Of Uri, SsdpSearchTrarget_Enum))

        Dim requestBuffer As Byte()
        requestBuffer = MakeSsdpRequest(SSDPEp.ToString, Target)

        ' Replaced before fetches start, because AsyncTxtReader_ReadComplete locks and appends to
        ' whatever list this field holds.
        UpnpRootDeviceList = New List(Of UPnPRootDevice)
        For i As Integer = 0 To SsdpResultReceive.Count - 1
            GetDeviceDescriptionAsync(SsdpResultReceive(i).Item1)
        Next
        For i As Integer = 1 To 12
            Application.DoEvents()
            Thread.Sleep(100)
        Next
        ' The field itself is returned, so descriptions that arrive after the wait are still
        ' appended to this same list until the next search replaces it.
        Return UpnpRootDeviceList
    End Function
    Dim RandomNumber As New Random
    ''' <summary>
    ''' Bundles a reply's destination, ST text and requested MX, so they fit the single object
    ''' parameter of Thread.Start.
    ''' </summary>
    Private Class SendMSearchResponse_Args
        Public remoteEP As System.Net.IPEndPoint
        Public STvalue As String
        Public MXValue As Integer
        Public Sub New(RemoteIP As System.Net.IPEndPoint, ST As String, MX As Integer)
            Me.remoteEP = RemoteIP
            Me.STvalue = ST
            Me.MXValue = MX
        End Sub
    End Class
    WithEvents SOAPRequest As UPnPSOAPRequest
    Dim UpnpRootDeviceList As List(Of UPnPRootDevice)
    ''' <summary>
    ''' Callback of the receive loop on SsdpResponseSocket. It finishes one datagram, answers it if
    ''' it is an M-SEARCH matching the local device, then starts the next receive. EndReceiveFrom
    ''' fills remoteEP with the sender, which becomes the unicast reply address.
    ''' </summary>
    Private Sub SsdpResponse(ar As IAsyncResult)
        Dim remoteEP As New IPEndPoint(IPAddress.Any, 0)
        Dim remoteSize As Integer
        Dim message As String
        Try
            ' Once CloseSocket has cleared the field, the pending receive completes and this exit
            ' stops the loop. A socket that is closed but not yet cleared makes EndReceiveFrom
            ' throw into the general catch, which also exits.
            If SsdpResponseSocket Is Nothing Then Exit Sub
            SyncLock SsdpResponseSocket
                remoteSize = SsdpResponseSocket.EndReceiveFrom(ar, remoteEP)
            End SyncLock
        Catch ex As SocketException When ex.SocketErrorCode = SocketError.ConnectionReset
            ' A reset left by an earlier reply to a closed port fails this receive only; receiving
            ' is re-armed below.
            Debug.Print("SSDPResponse 수신 오류: " & ex.Message)
        Catch ex As Exception
            Debug.Print("SSDPResponse 수신 오류: " & ex.Message)
            Exit Sub
        End Try

        ' After a connection reset, remoteSize is still 0, so the message is empty and only the
        ' final Else branch runs before re-arming.
        message = System.Text.Encoding.UTF8.GetString(SsdpResponseBuffer, 0, remoteSize)
        ' The whole text is searched case-insensitively and NOTIFY is tested first, so a datagram
        ' containing both words is ignored.
        If message.ToUpper.Contains("NOTIFY") Then
            '그냥 무시하자 M-search만 응답하자
        ElseIf message.ToUpper.Contains("M-SEARCH") Then
            Dim srchstruct As New UPnPRootDevice.SearchTarget_Type(message)
            Dim MX As Integer = GetMXvalue(message)

            Select Case srchstruct.SearchTarget
                ' ssdp:all gets a single reply whose ST is the device type, not one reply per
                ' service.
                Case UPnPRootDevice.SearchTarget_enum.all
                    SendMSearchResponse(remoteEP, MyRootDevice.device.deviceType, MX)
                Case UPnPRootDevice.SearchTarget_enum.rootdevice
                    SendMSearchResponse(remoteEP, srchstruct.STValue, MX)

                ' A URN matches by substring against the device type or any service type; the
                ' reply echoes the requested ST.
                Case UPnPRootDevice.SearchTarget_enum.urn
                    Dim matched As Boolean = False
                    If srchstruct.STValue.Contains(MyRootDevice.GetDeviceType.ToString) Then
                        matched = True
                    Else
                        For ii As Integer = 0 To MyRootDevice.device.serviceList.Count - 1
                            If srchstruct.STValue.Contains(MyRootDevice.device.serviceList(ii).serviceType.ToString) Then
                                matched = True
                                Exit For
                            End If
                        Next
                    End If
                    If matched Then SendMSearchResponse(remoteEP, srchstruct.STValue, MX)
                Case UPnPRootDevice.SearchTarget_enum.uuid
                    If srchstruct.STValue.Contains(MyRootDevice.UUID.ToString) Then SendMSearchResponse(remoteEP, srchstruct.STValue, MX)
                ' Other targets get no reply.
                Case Else
            End Select
        Else
            Debug.Print("상대편으로 부터 알수 없는 브로드 캐스트 메시지가 수신되었습니다:" & remoteEP.ToString)
        End If

        Try
            ' If CloseSocket has set the field to Nothing, SyncLock throws and the catch below
            ' ends the loop without re-arming.
            SyncLock SsdpResponseSocket
                SsdpResponseSocket.BeginReceiveFrom(SsdpResponseBuffer, 0, SsdpResponseBuffer.Count, 0,
                                                New IPEndPoint(IPAddress.Any, 0), AddressOf SsdpResponse, Nothing)
            End SyncLock
        Catch ex As Exception
            Debug.Print("SsdpResponse 함수에서 오류 발생: " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Each reply gets its own thread so the random delay never holds up the receive callback. New
    ''' threads are foreground by default, so a waiting reply can keep the process alive until it
    ''' sends.
    ''' </summary>
    Private Sub SendMSearchResponse(remoteEP As IPEndPoint, STvalue As String, MXValue As Integer)
        Dim thr As New Thread(AddressOf SendMSearchResponse_Thread)
        thr.Start(New SendMSearchResponse_Args(remoteEP, STvalue, MXValue))
    End Sub

    Private Sub SendMSearchResponse_Thread(p As SendMSearchResponse_Args)

        With p
            ' MX is clamped to 0–5 seconds, in place on the argument object.
            If .MXValue > 5 Then .MXValue = 5
            If .MXValue < 0 Then .MXValue = 0

            Dim delay As Integer
            ' Random is not thread-safe, and replies run on threads of their own.
            SyncLock RandomNumber
                ' A random point in the MX window, in ms: MX 3 and a draw of 0.5 give 1500.
                delay = (RandomNumber.NextDouble * 1000) * .MXValue
            End SyncLock
            ' Only a fifth of the window is used, so 1500 becomes 300 ms. The longest wait, at MX
            ' 5, stays under 1000 ms, and MX 0 gives no delay.
            delay = CInt(delay * 0.2)
            If delay < 0 Then delay = 0
            Thread.Sleep(delay)

            Debug.Print("MX: {0}. delay:{1}", .MXValue, delay)


            ' The response text comes from the root device for the ST chosen in SsdpResponse, and
            ' is sent unicast from port 1900 to the searcher.
            Dim mesg() As Byte = System.Text.Encoding.UTF8.GetBytes(MyRootDevice.MSearchResponse(.STvalue))
            Try
                If SsdpResponseSocket Is Nothing Then Exit Sub
                SyncLock SsdpResponseSocket
                    SsdpResponseSocket.SendTo(mesg, .remoteEP)

                End SyncLock
            Catch ex As Exception
                ' CloseSocket may close the socket or set it to Nothing between the check and the send.
                Debug.Print("SsdpResponse 오류:" & ex.Message)
            End Try

        End With

    End Sub
    ''' <summary>
    ''' Returns the number on the first line starting with "MX:" in any case. Val reads a leading
    ''' number, so "MX: 3" gives 3 and non-numeric text gives 0. A missing header also yields 0,
    ''' which SendMSearchResponse_Thread turns into no delay.
    ''' </summary>
    Private Function GetMXvalue(Message As String) As Integer
        'MX값을 읽어 들인다.
        Dim words() As String
        words = Split(Message, vbCrLf)
        For i As Integer = 0 To words.Count - 1
            If words(i).ToUpper.StartsWith("MX:".ToUpper) Then
                Dim s As String = words(i).Substring("MX:".Length).Trim
                Return Val(s)
            End If
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Classifies an M-SEARCH by its ST line only. Names are tested case-sensitively in the order
    ''' MediaRenderer, MediaServer, MediaController, rootdevice, and the first hit wins. ssdp:all
    ''' and other URNs give none.
    ''' </summary>
    Public Function GetMSearchDeviceType(Message As String) As SsdpSearchTrarget_Enum
        Dim words() As String = Split(Message, vbCrLf)
        For ii As Integer = 0 To words.Count - 1
            If words(ii).ToUpper.StartsWith("ST:".ToUpper) Then
                If words(ii).Contains(SsdpSearchTrarget_Enum.MediaRenderer.ToString) Then Return SsdpSearchTrarget_Enum.MediaRenderer
                If words(ii).Contains(SsdpSearchTrarget_Enum.MediaServer.ToString) Then Return SsdpSearchTrarget_Enum.MediaServer
                If words(ii).Contains(SsdpSearchTrarget_Enum.MediaController.ToString) Then Return SsdpSearchTrarget_Enum.MediaController
                If words(ii).Contains(SsdpSearchTrarget_Enum.rootdevice.ToString) Then Return SsdpSearchTrarget_Enum.rootdevice
            End If
        Next
        Return SsdpSearchTrarget_Enum.none
    End Function
    Public Function ParseSsdpResponse(response As String) As Tuple(Of Uri, SsdpSearchTrarget_Enum)
        Dim lines() As String = Split(response, vbCrLf)
        Dim ret_st As SsdpSearchTrarget_Enum = SsdpSearchTrarget_Enum.none
        Dim location As New Uri("http://0.0.0.0:0/")
        For i As Integer = 0 To lines.Count - 1
            If lines(i).ToLowerInvariant.StartsWith("location:") Then
                ' New Uri throws UriFormatException on a relative or malformed value, and nothing
                ' here catches it.
                location = New Uri(lines(i).Substring("location:".Length).Trim)
            End If
            ' The location test sits above these Continue For checks, so a line matching both
            ' still sets the location.
            If lines(i).Contains(SsdpSearchTrarget_Enum.MediaRenderer.ToString) Then
                ret_st = SsdpSearchTrarget_Enum.MediaRenderer
                Continue For
            End If
            If lines(i).Contains(SsdpSearchTrarget_Enum.MediaServer.ToString) Then
                ret_st = SsdpSearchTrarget_Enum.MediaServer
                Continue For
            End If
            If lines(i).Contains(SsdpSearchTrarget_Enum.MediaController.ToString) Then
                ret_st = SsdpSearchTrarget_Enum.MediaController
                Continue For
            End If
            If lines(i).Contains(SsdpSearchTrarget_Enum.rootdevice.ToString) Then
                ret_st = SsdpSearchTrarget_Enum.rootdevice
                Continue For
            End If
        Next
        If ret_st = SsdpSearchTrarget_Enum.none Then
            Return Nothing
        Else
            Return New Tuple(Of Uri, SsdpSearchTrarget_Enum)(location, ret_st)
        End If
    End Function
    ''' <summary>
    ''' Builds a bare HTTP/1.1 GET for the URI's path and query with an explicit Host:port, paired
    ''' with the URI it targets. Port is the scheme default when the URI names none, e.g. 80 for
    ''' http.
    ''' </summary>
    Public Function MakeRawGetRequest(requestUri As Uri) As Tuple(Of Uri, Byte())
        Dim s As String = "GET " & requestUri.PathAndQuery & " HTTP/1.1" & vbCrLf &
            "Host: " & requestUri.Host & ":" & requestUri.Port & vbCrLf & vbCrLf

        Return Tuple.Create(requestUri, System.Text.Encoding.UTF8.GetBytes(s))

    End Function

#Region "detail description 읽기 부분"

    WithEvents AsyncTxtReader As AsyncTextReader

    ''' <summary>
    ''' The reader is created once and reused; results come back through ReadComplete or ReadFail.
    ''' </summary>
    Private Sub GetDeviceDescriptionAsync(URI As System.Uri)
        If AsyncTxtReader Is Nothing Then
            AsyncTxtReader = New AsyncTextReader
        End If

        AsyncTxtReader.LoadAsync(URI, 0)
    End Sub
    ''' <summary>
    ''' Descriptions that DecodeDeviceDescription rejects (Nothing) are dropped. The lock serializes
    ''' appends against any other completion writing to the same list.
    ''' </summary>
    Private Sub AsyncTxtReader_ReadComplete(sResult As String, RemoteURI As System.Uri, ListIndex As Integer) Handles AsyncTxtReader.ReadComplete
        Dim device As UPnPRootDevice = DecodeDeviceDescription(sResult, RemoteURI)
        SyncLock UpnpRootDeviceList
            If device IsNot Nothing Then
                UpnpRootDeviceList.Add(device)
            End If
        End SyncLock

    End Sub
    Private Sub SOAPRequest_ProtocolInfoEvent(ProtocolInfo As UPnPSOAPRequest.UPnPGetProtocolInfo_define) Handles SOAPRequest.ProtocolInfoEvent
        Debug.Print(ProtocolInfo.Sink)
    End Sub
    Private Sub AsyncTxtReader_ReadFail(HostURI As Uri, ListIndex As Integer) Handles AsyncTxtReader.ReadFail
        Debug.Print(HostURI.ToString & "로의 비동기 Text 읽기가 실패하였습니다.")
    End Sub
    ''' <summary>
    ''' Parses description XML into a new UPnPRootDevice tied to the URI it came from.
    ''' GetElementsByTagName searches the whole document, so icons, services and device elements of
    ''' embedded devices are merged into the one result. Returns Nothing when the document has no
    ''' service or no device element. LoadXml throws on malformed XML.
    ''' </summary>
    Private Function DecodeDeviceDescription(sResult As String, RemoteURI As System.Uri) As UPnPRootDevice
        Debug.Print(sResult)

        Dim device As New UPnPRootDevice(Nothing)

        device.LocationURI = RemoteURI

        Dim xmlDoc As New System.Xml.XmlDocument

        xmlDoc.LoadXml(sResult)

        Dim elements As System.Xml.XmlNodeList
        elements = xmlDoc.GetElementsByTagName("specVersion")
        ' Only the first specVersion element's children are copied.
        DynamicTypeConversion.SetFieldValueFromXMLNodeList(device.specVersion, elements.Item(0).ChildNodes)

        elements = xmlDoc.GetElementsByTagName("icon")
        device.device.iconList = New List(Of UPnPDevice.icon)
        For Each sVal As System.Xml.XmlNode In elements
            Dim iconvalue As New UPnPDevice.icon
            DynamicTypeConversion.SetFieldValueFromXMLNodeList(iconvalue, sVal.ChildNodes)
            If iconvalue IsNot Nothing Then
                device.device.iconList.Add(iconvalue)
            End If
        Next

        elements = xmlDoc.GetElementsByTagName("service")
        If elements.Count = 0 Then Return Nothing

        ' Entries already in the list are dropped, so only parsed services remain.
        device.device.serviceList.Clear()
        For Each sVal As System.Xml.XmlNode In elements
            Dim servicevalue As New UPnPDevice.service
            DynamicTypeConversion.SetFieldValueFromXMLNodeList(servicevalue, sVal.ChildNodes)
            If servicevalue IsNot Nothing Then
                device.device.serviceList.Add(servicevalue)
            End If
        Next

        elements = xmlDoc.GetElementsByTagName("device")
        If elements.Count = 0 Then Return Nothing
        ' Each device element's children are applied in document order onto the same
        ' device.device, so an embedded device's values are applied after the root's.
        For Each sVal As System.Xml.XmlNode In elements
            DynamicTypeConversion.SetFieldValueFromXMLNodeList(device.device, sVal.ChildNodes)
        Next
        Return device

    End Function
#End Region

    ''' <summary>
    ''' Sends to the SSDP address on port 1900 from UDPSocket's system-chosen port. It needs
    ''' InitSocket to have run and CloseSocket not yet to have cleared UDPSocket.
    ''' </summary>
    Public Sub SendMulticastMessage(Message As String)
        Dim bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(Message)

        UDPSocket.Send(bytes, bytes.Count, SSDPEp)
    End Sub
    ''' <summary>
    ''' The loop runs HowMnayTimes + 1 rounds: the constructor's 2 gives 3 rounds, the timer's 1
    ''' gives 2. Every round announces rootdevice, ConnectionManager and uuid, plus the
    ''' type-specific device and services; a MediaController adds nothing. Rounds are 20 ms apart.
    ''' </summary>
    Private Sub SendNotifyAlive(HowMnayTimes As Integer)
        LastestNotifyTime = Now()
        Debug.Print("Notify 메시지 발송: " & LastestNotifyTime.ToString)
        For i As Integer = 0 To HowMnayTimes
            SendMulticastMessage(MyRootDevice.NOTIFYMessage(UPnPRootDevice.NOTIFYName_enum.rootdevice))
            SendMulticastMessage(MyRootDevice.NOTIFYMessage(UPnPRootDevice.NOTIFYName_enum.ConnectionManager))
            SendMulticastMessage(MyRootDevice.NOTIFYMessage(UPnPRootDevice.NOTIFYName_enum.uuid))

            Select Case MyRootDevice.GetDeviceType
                Case UPnPRootDevice.UPnPDeviceType_enum.MediaServer
                    SendMulticastMessage(MyRootDevice.NOTIFYMessage(UPnPRootDevice.NOTIFYName_enum.MediaServer))
                    SendMulticastMessage(MyRootDevice.NOTIFYMessage(UPnPRootDevice.NOTIFYName_enum.ContentDirectory))
                Case UPnPRootDevice.UPnPDeviceType_enum.MediaRenderer
                    SendMulticastMessage(MyRootDevice.NOTIFYMessage(UPnPRootDevice.NOTIFYName_enum.MediaRenderer))
                    SendMulticastMessage(MyRootDevice.NOTIFYMessage(UPnPRootDevice.NOTIFYName_enum.RenderingControl))
                    SendMulticastMessage(MyRootDevice.NOTIFYMessage(UPnPRootDevice.NOTIFYName_enum.AVTransport))
                Case UPnPRootDevice.UPnPDeviceType_enum.MediaController
            End Select

            Thread.Sleep(20)
        Next
    End Sub
    ''' <summary>
    ''' Sends two back-to-back rounds of the same six byebye messages, whatever GetDeviceType
    ''' returns.
    ''' </summary>
    Public Sub SendNotifyByeBye()
        For i As Integer = 0 To 1
            SendMulticastMessage(MyRootDevice.byebyeMessage(UPnPRootDevice.NOTIFYName_enum.MediaRenderer))
            SendMulticastMessage(MyRootDevice.byebyeMessage(UPnPRootDevice.NOTIFYName_enum.AVTransport))
            SendMulticastMessage(MyRootDevice.byebyeMessage(UPnPRootDevice.NOTIFYName_enum.ConnectionManager))
            SendMulticastMessage(MyRootDevice.byebyeMessage(UPnPRootDevice.NOTIFYName_enum.RenderingControl))
            SendMulticastMessage(MyRootDevice.byebyeMessage(UPnPRootDevice.NOTIFYName_enum.rootdevice))
            SendMulticastMessage(MyRootDevice.byebyeMessage(UPnPRootDevice.NOTIFYName_enum.uuid))
        Next
    End Sub


    ''' <summary>
    ''' Send-only socket for multicast NOTIFY traffic.
    ''' </summary>
    Dim UDPSocket As System.Net.Sockets.UdpClient
    Dim MuticastReceiveBuffer As Byte()
    ''' <summary>
    ''' Bound to port 1900; it receives searches and sends M-SEARCH replies, and is shared with
    ''' reply threads under SyncLock.
    ''' </summary>
    Dim SsdpResponseSocket As Socket
    Dim SsdpResponseBuffer As Byte()
    ''' <summary>
    ''' SSDP destination: the configured address on port 1900.
    ''' </summary>
    Dim SSDPEp As New System.Net.IPEndPoint(System.Net.IPAddress.Parse(cConfig.Values.SSDPMulticastAddress), 1900)
    Const SIO_UDP_CONNRESET As Integer = -1744830452
    Dim inValue(3) As Byte, outValue(3) As Byte
    Dim NofifyTimer As System.Timers.Timer
    ''' <summary>
    ''' The interval is half the max-age, in ms, with integer division: 1800 gives 900000 ms, and
    ''' 1801 gives the same. A max-age below 2 yields 0, which the Timer constructor rejects. The
    ''' timer repeats and fires on a pool thread.
    ''' </summary>
    Private Sub InitNotifyTimer()

        NofifyTimer = New System.Timers.Timer((MyRootDevice.CacheControlMaxAge \ 2) * 1000)
        AddHandler NofifyTimer.Elapsed, AddressOf NotifyTimerHandler

        NofifyTimer.Enabled = True
        NofifyTimer.Start()
    End Sub
    Private Sub NotifyTimerHandler()
        SendNotifyAlive(1)
    End Sub
    ''' <summary>
    ''' ReuseAddress is set before Bind so other SSDP listeners on the host can share port 1900.
    ''' </summary>
    Private Sub InitSocket()
        ' Array.Resize on Nothing allocates a fresh 8192-byte buffer.
        System.Array.Resize(SsdpResponseBuffer, 8192)
        System.Array.Resize(MuticastReceiveBuffer, 8192)

        SsdpResponseSocket = New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        With SsdpResponseSocket
            .SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, 1)
            .ExclusiveAddressUse = False
            .MulticastLoopback = True
            .EnableBroadcast = True

            .Bind(New System.Net.IPEndPoint(System.Net.IPAddress.Any, 1900))

            ' The group is joined on the interface given by UPnPCommon.MyIP only, and only when the SSDP
            ' address is a multicast one.
            Dim multiCastoption As New Net.Sockets.MulticastOption(SSDPEp.Address, UPnPCommon.MyIP)
            ' An address whose first byte is 239 passes this test; one starting with 192 does not.
            If SSDPEp.Address.GetAddressBytes(0) >= 224 Then .SetSocketOption(SocketOptionLevel.IP, SocketOptionName.AddMembership, multiCastoption)

            ' First receive of the loop that SsdpResponse keeps re-arming.
            .BeginReceiveFrom(SsdpResponseBuffer, 0, SsdpResponseBuffer.Count, 0,
                              New Net.IPEndPoint(IPAddress.Any, 0), AddressOf SsdpResponse, Nothing)

        End With

        UDPSocket = New System.Net.Sockets.UdpClient(AddressFamily.InterNetwork)
        UDPSocket.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, 1)
        UDPSocket.Client.ExclusiveAddressUse = False
        ' Port 0 lets the system pick the sending port.
        UDPSocket.Client.Bind(New System.Net.IPEndPoint(IPAddress.Any, 0))

    End Sub
    ''' <summary>
    ''' Order matters. The timer stops first so no new alive round starts, and byebye goes out while
    ''' UDPSocket is still open. Each socket is then set to Nothing after closing, which the receive
    ''' callback and reply threads check in order to stop.
    ''' </summary>
    Sub CloseSocket()
        NofifyTimer.Stop()

        SendNotifyByeBye()

        If UDPSocket IsNot Nothing Then
            UDPSocket.Client.Shutdown(SocketShutdown.Both)
            UDPSocket.Close()
            UDPSocket = Nothing
        End If

        Thread.Sleep(10)

        If SsdpResponseSocket IsNot Nothing Then
            ' Leaves the group on the same interface that InitSocket joined.
            If SSDPEp.Address.GetAddressBytes(0) >= 224 Then SsdpResponseSocket.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.DropMembership,
                                             New MulticastOption(SSDPEp.Address, UPnPCommon.MyIP))
            SsdpResponseSocket.Shutdown(SocketShutdown.Both)
            SsdpResponseSocket.Close()
            SsdpResponseSocket = Nothing
        End If

    End Sub

    Public Sub New(ByRef rootdevice As UPnPRootDevice)
        ' The root device is set first, as an M-SEARCH can arrive as soon as InitSocket starts
        ' receiving; the sockets must exist before the byebye and alive sends below.
        MyRootDevice = rootdevice

        InitSocket()

        ' Two byebye rounds 50 ms apart withdraw any earlier announcement before three alive
        ' rounds. The timer then keeps repeating alive.
        SendNotifyByeBye()
        Thread.Sleep(50)
        SendNotifyByeBye()
        Thread.Sleep(50)
        SendNotifyAlive(2)
        InitNotifyTimer()

        Randomize()
    End Sub
End Class
