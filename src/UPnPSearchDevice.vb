' Discovers UPnP devices on the local network over SSDP and turns their description documents into
' UPnPRootDevice objects. The constructor opens one UDP socket, joins the SSDP multicast group and
' starts a receive loop in SocketReceive, which parses each reply into a location URI and device
' type and stores it in SsdpResultReceive. SearchDevice sends M-SEARCH, waits for replies, then
' has AsyncTextReader fetch each location, and the ReadComplete handler decodes the XML into
' UpnpRootDeviceList. Both collections are used from the receive callback or reader events as well
' as from SearchDevice, so each is locked while used.
Imports System.Net.Sockets
Imports System.Net
Imports System.Xml
Imports System.Text

Public Class UPnPSearchDevice
    ''' <summary>
    ''' Member names are used as text: MakeSsdpRequest puts them into the device URN and the parsers
    ''' search for them as substrings, so renaming a member changes what is sent and matched.
    ''' </summary>
    Public Enum SsdpSearchTrarget_Enum
        none
        all
        rootdevice
        MediaServer
        MediaRenderer
        MediaController
    End Enum
    Private LastestNotifyTime As DateTime

    ''' <summary>
    ''' Holds distinct (location, type) pairs for the current search; Tuple compares by value, so a
    ''' reply received several times is stored once. SearchDevice replaces it with a new set on each
    ''' call.
    ''' </summary>
    Private SsdpResultReceive As HashSet(Of Tuple(Of Uri, SsdpSearchTrarget_Enum))
    ''' <summary>
    ''' Every target other than all goes into the device URN by its enum name, so MediaRenderer
    ''' gives ST: urn:schemas-upnp-org:device:MediaRenderer:1 and none gives device:none:1. The
    ''' trailing blank line ends the header block.
    ''' </summary>
    Public Function MakeSsdpRequest(ByVal authority As String,
                                    ByVal searchTarget As SsdpSearchTrarget_Enum,
                                    ByVal MXSecond As Integer) As Byte()
        Dim requestString As String = "M-SEARCH * HTTP/1.1" & vbCrLf &
                                      "HOST: " & authority & vbCrLf
        Select Case searchTarget
            Case SsdpSearchTrarget_Enum.all
                requestString &= "ST: ssdp:all" & vbCrLf
            Case Else
                requestString &= "ST: urn:schemas-upnp-org:device:" & searchTarget.ToString & ":1" & vbCrLf
        End Select

        requestString &= "MAN: ""ssdp:discover""" & vbCrLf &
                         "MX: " & MXSecond.ToString & vbCrLf &
                         vbCrLf
        MakeSsdpRequest = Encoding.UTF8.GetBytes(requestString)
    End Function
    ''' <summary>
    ''' Builds the same text as MakeSsdpRequest, returned as a string, so a format change has to be
    ''' made in both.
    ''' </summary>
    Public Function MakeSsdpRequestAsString(ByVal authority As String,
                                    ByVal searchTarget As SsdpSearchTrarget_Enum,
                                    ByVal MXSecond As Integer) As String
        Dim requestString As String = "M-SEARCH * HTTP/1.1" & vbCrLf &
                                      "HOST: " & authority & vbCrLf
        Select Case searchTarget
            Case SsdpSearchTrarget_Enum.all
                requestString &= "ST: ssdp:all" & vbCrLf
            Case Else
                requestString &= "ST: urn:schemas-upnp-org:device:" & searchTarget.ToString & ":1" & vbCrLf
        End Select

        requestString &= "MAN: ""ssdp:discover""" & vbCrLf &
                         "MX: " & MXSecond.ToString & vbCrLf &
                         vbCrLf


        Return requestString
    End Function

    ' Reference URL : https://msdn.microsoft.com/ko-kr/library/windows/desktop/ms741611%28v=vs.85%29.aspx
    Private Const SIO_UDP_CONNRESET As Integer = -1744830452
    ' the standard value for SIO_UDP_CONNRESET is returned from the OS

    Private WithEvents SOAPRequest As UPnPSOAPRequest

    ''' <summary>
    ''' SearchDevice returns this same list object, so descriptions arriving after it returns are
    ''' still appended until the next search replaces the field.
    ''' </summary>
    Private UpnpRootDeviceList As List(Of UPnPRootDevice)

    ''' <summary>
    ''' Blocks the calling thread for the whole search. With MX = 3 the sends and sleeps take 40 +
    ''' 3000 + 200 = 3240 ms, then polling adds up to 12 × 100 = 1200 ms. The wait covers MX because
    ''' devices may spread replies over that many seconds.
    ''' </summary>
    Public Function SearchDevice(ByVal Target As SsdpSearchTrarget_Enum,
                                 ByVal MXSecond As Integer,
                                 ByVal SearchTargetUDN As String) As List(Of UPnPRootDevice)
        SsdpResultReceive = New HashSet(Of Tuple(Of Uri, SsdpSearchTrarget_Enum))
        Dim sendByte() As Byte = MakeSsdpRequest(SSDPEp.ToString, Target, MXSecond)
        ' Sent three times 20 ms apart because UDP datagrams can be lost; the duplicate replies
        ' collapse in the set.
        MulticastSocket.SendTo(sendByte, SSDPEp)
        System.Threading.Thread.Sleep(20)
        MulticastSocket.SendTo(sendByte, SSDPEp)
        System.Threading.Thread.Sleep(20)
        MulticastSocket.SendTo(sendByte, SSDPEp)
        System.Threading.Thread.Sleep(MXSecond * 1000)
        System.Threading.Thread.Sleep(200)

        ' This placeholder matches no reply unless the local renderer server supplies its real
        ' location; replies pointing there are skipped so the program does not list itself.
        Dim MyLocationURI As New Uri("http://128.0.0.1:0")
        If frmMain.MediaRendererWebServer IsNot Nothing Then
            MyLocationURI = frmMain.MediaRendererWebServer.GetLocationURI
        End If
        UpnpRootDeviceList = New List(Of UPnPRootDevice)
        ' Late replies are still added by SocketReceive, so the set is locked while it is read.
        SyncLock SsdpResultReceive
            For n = 0 To SsdpResultReceive.Count - 1
                If SsdpResultReceive(n).Item1 = MyLocationURI Then
                    Debug.Print("내 자신을 Media Renderer로 처리할 수 없음")
                    Continue For
                End If
                GetDeviceDescriptionAsync(SsdpResultReceive(n).Item1)
            Next
        End SyncLock
        ' Polls for up to 1.2 s while descriptions load; DoEvents keeps window messages running on
        ' the waiting thread. With a SearchTargetUDN it returns as soon as a device with that UDN
        ' is listed.
        For i = 1 To 12
            System.Windows.Forms.Application.DoEvents()
            System.Threading.Thread.Sleep(100)
            If String.IsNullOrEmpty(SearchTargetUDN) = False Then
                SyncLock UpnpRootDeviceList
                    For j = 0 To UpnpRootDeviceList.Count - 1
                        If UpnpRootDeviceList(j).device.UDN = SearchTargetUDN Then
                            Return UpnpRootDeviceList
                        End If
                    Next
                End SyncLock
            End If
        Next
        Return UpnpRootDeviceList
    End Function

    ''' <summary>
    ''' Val reads the leading number after a case-insensitive MX: prefix, so "MX: 3" gives 3, and a
    ''' missing or non-numeric value gives 0.
    ''' </summary>
    Private Function GetMXvalue(ByVal Message As String) As Integer
        Dim aryLocal() As String = Split(Message, vbCrLf)
        For i = 0 To aryLocal.Count - 1
            If aryLocal(i).ToUpper.StartsWith("MX:".ToUpper) Then
                Dim mxText As String = aryLocal(i).Substring("MX:".Length).Trim
                Return Val(mxText)
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' The first ST line naming a known type decides, checked in the order MediaRenderer,
    ''' MediaServer, MediaController, rootdevice, case-sensitively; ST: ssdp:all yields none.
    ''' </summary>
    Public Function GetMSearchDeviceType(ByVal Message As String) As SsdpSearchTrarget_Enum
        Dim aryLocal() As String = Split(Message, vbCrLf)
        For i = 0 To aryLocal.Count - 1
            If aryLocal(i).ToUpper.StartsWith("ST:".ToUpper) Then
                If aryLocal(i).Contains(SsdpSearchTrarget_Enum.MediaRenderer.ToString) Then
                    Return SsdpSearchTrarget_Enum.MediaRenderer
                End If
                If aryLocal(i).Contains(SsdpSearchTrarget_Enum.MediaServer.ToString) Then
                    Return SsdpSearchTrarget_Enum.MediaServer
                End If
                If aryLocal(i).Contains(SsdpSearchTrarget_Enum.MediaController.ToString) Then
                    Return SsdpSearchTrarget_Enum.MediaController
                End If
                If aryLocal(i).Contains(SsdpSearchTrarget_Enum.rootdevice.ToString) Then
                    Return SsdpSearchTrarget_Enum.rootdevice
                End If
            End If
        Next
        Return SsdpSearchTrarget_Enum.none
    End Function

    ''' <summary>
    ''' Every line, not only ST, is scanned, and each matching line overwrites the type, so the last
    ''' one decides; a USN line ending device:MediaServer:1 gives MediaServer. Returns Nothing when
    ''' no known type is found or the location is not absolute.
    ''' </summary>
    Public Function ParseSsdpResponse(ByVal response As String) As Tuple(Of Uri, SsdpSearchTrarget_Enum)
        Dim aryLocal() As String = Split(response, vbCrLf)
        Dim tmpDeviceType As SsdpSearchTrarget_Enum = SsdpSearchTrarget_Enum.none
        Dim tmpLocationURI As New Uri("http://0.0.0.0:0/")
        For i = 0 To aryLocal.Count - 1
            If aryLocal(i).ToLower.StartsWith("location:".ToLower) Then
                ' A reply whose location is no absolute URI cannot be used.
                If Not Uri.TryCreate(aryLocal(i).Substring("location:".Length).Trim, UriKind.Absolute, tmpLocationURI) Then Return Nothing
                Debug.Print(aryLocal(i))
            End If
            If aryLocal(i).Contains(SsdpSearchTrarget_Enum.MediaRenderer.ToString) Then
                tmpDeviceType = SsdpSearchTrarget_Enum.MediaRenderer
            ElseIf aryLocal(i).Contains(SsdpSearchTrarget_Enum.MediaServer.ToString) Then
                tmpDeviceType = SsdpSearchTrarget_Enum.MediaServer
            ElseIf aryLocal(i).Contains(SsdpSearchTrarget_Enum.MediaController.ToString) Then
                tmpDeviceType = SsdpSearchTrarget_Enum.MediaController
            ElseIf aryLocal(i).Contains(SsdpSearchTrarget_Enum.rootdevice.ToString) Then
                tmpDeviceType = SsdpSearchTrarget_Enum.rootdevice
            End If
        Next
        If tmpDeviceType = SsdpSearchTrarget_Enum.none Then Return Nothing
        ParseSsdpResponse = New Tuple(Of Uri, SsdpSearchTrarget_Enum)(tmpLocationURI, tmpDeviceType)
    End Function

    ''' <summary>
    ''' An error from EndReceiveFrom, including the one after CloseSocket closes the socket, exits
    ''' without starting another receive, which ends the loop.
    ''' </summary>
    Private Sub SocketReceive(ByVal ar As System.IAsyncResult)
        Dim remoteEp As New IPEndPoint(IPAddress.Any, 0)

        Dim lenReceive As Integer

        Dim mySocket As Socket = MulticastSocket
        Try
            lenReceive = mySocket.EndReceiveFrom(ar, remoteEp)
        Catch ex As Exception
            Debug.Print("SSDPResponse 수신 오류: " & ex.Message)
            Exit Sub
        End Try
        Dim response As String = Encoding.UTF8.GetString(MuticastReceiveBuffer, 0, lenReceive)
        Dim aryLocal() As String = Split(response, vbCrLf)

        Debug.Print(String.Format("Received UDP Socket data from {0}: {1}", remoteEp.ToString, aryLocal(0)))
        Debug.Print(response)
        Dim RX As Tuple(Of Uri, SsdpSearchTrarget_Enum) = ParseSsdpResponse(response)
        ' Locked because SearchDevice reads the set on its own thread.
        If RX IsNot Nothing Then
            SyncLock SsdpResultReceive
                SsdpResultReceive.Add(RX)
            End SyncLock
        End If
        ' Re-armed only after the reply is decoded, because the next receive writes into the same
        ' shared buffer.
        mySocket.BeginReceiveFrom(MuticastReceiveBuffer, 0, MuticastReceiveBuffer.Count, 0,
                      New IPEndPoint(IPAddress.Any, 0),
                      AddressOf SocketReceive,
                      Nothing)
        mySocket = Nothing
    End Sub

    Private Const MAX_LOCATION_CN As Integer = 1024

    ''' <summary>
    ''' For a URI with path /desc.xml on port 8080 this gives GET /desc.xml HTTP/1.1 and Host:
    ''' host:8080, then the blank line ending the headers; the URI is returned alongside so a reply
    ''' can be matched to it.
    ''' </summary>
    Public Function MakeRawGetRequest(ByVal requestUri As Uri) As Tuple(Of Uri, Byte())
        Dim requestString As String = "GET " & requestUri.PathAndQuery & " HTTP/1.1" & vbCrLf &
                                      "Host: " & requestUri.Host & ":" & requestUri.Port & vbCrLf & vbCrLf
        Return Tuple.Create(Of Uri, Byte())(requestUri, Encoding.UTF8.GetBytes(requestString))

    End Function
    Private WithEvents AsyncTxtReader As AsyncTextReader

    ''' <summary>
    ''' One reader is created on first use and shared by all fetches; index 0 is passed every time,
    ''' so handlers tell results apart by RemoteURI.
    ''' </summary>
    Private Sub GetDeviceDescriptionAsync(ByVal URI As Uri)
        If AsyncTxtReader Is Nothing Then
            AsyncTxtReader = New AsyncTextReader
        End If
        AsyncTxtReader.LoadAsync(URI, 0)
    End Sub

    Private Sub AsyncTxtReader_ReadComplete(sResult As String, RemoteURI As Uri, ListIndex As Integer) Handles AsyncTxtReader.ReadComplete
        ' Decoding runs outside the lock; only the add is locked, since SearchDevice reads the
        ' list while polling.
        Dim myDevice As UPnPRootDevice = DecodeDeviceDescription(sResult, RemoteURI)
        SyncLock UpnpRootDeviceList
            If myDevice IsNot Nothing Then
                UpnpRootDeviceList.Add(myDevice)
            End If
        End SyncLock
    End Sub


    Private Sub SOAPRequest_ProtocolInfoEvent(ProtocolInfo As UPnPSOAPRequest.UPnPGetProtocolInfo_define) Handles SOAPRequest.ProtocolInfoEvent
        Debug.Print(ProtocolInfo.Sink)
    End Sub
    Private Sub AsyncTxtReader_ReadFail(ByVal HostURI As Uri, ByVal ListIndex As Integer) Handles AsyncTxtReader.ReadFail
        Debug.Print(HostURI.ToString & "로의 비동기 Text 읽기가 실패하였습니다.")
    End Sub

    ''' <summary>
    ''' Throws if the text is not well-formed XML. GetElementsByTagName searches the whole document,
    ''' so icons and services of embedded devices land in the root device's lists.
    ''' </summary>
    Private Function DecodeDeviceDescription(ByVal sResult As String, ByVal RemoteURI As Uri) As UPnPRootDevice
        Debug.Print(sResult)
        Dim rootdevice As New UPnPRootDevice(Nothing)
        rootdevice.LocationURI = RemoteURI
        Dim xmlDoc As New Xml.XmlDocument
        xmlDoc.LoadXml(sResult)
        Dim xmlNodeList As Xml.XmlNodeList

        'Application Layer
        'Discovery Layer
        'Description Layer
        'Control Layer
        'Event Layer
        'presentation Layer
        xmlNodeList = xmlDoc.GetElementsByTagName("specVersion")
        DynamicTypeConversion.SetFieldValueFromXMLNodeList(rootdevice.specVersion, xmlNodeList.Item(0).ChildNodes)
        xmlNodeList = xmlDoc.GetElementsByTagName("icon")
        rootdevice.device.iconList = New List(Of UPnPDevice.icon)
        For Each xmlNode As Xml.XmlNode In xmlNodeList
            Dim MyIcon As New UPnPDevice.icon
            DynamicTypeConversion.SetFieldValueFromXMLNodeList(MyIcon, xmlNode.ChildNodes)
            If MyIcon IsNot Nothing Then rootdevice.device.iconList.Add(MyIcon)
        Next
        xmlNodeList = xmlDoc.GetElementsByTagName("service")
        ' A description listing no service yields Nothing and is never added.
        If xmlNodeList.Count = 0 Then Return Nothing

        rootdevice.device.serviceList.Clear()
        For Each xmlNode As Xml.XmlNode In xmlNodeList
            Dim service As New UPnPDevice.service
            DynamicTypeConversion.SetFieldValueFromXMLNodeList(service, xmlNode.ChildNodes)
            If service IsNot Nothing Then rootdevice.device.serviceList.Add(service)
        Next

        xmlNodeList = xmlDoc.GetElementsByTagName("device")
        If xmlNodeList.Count = 0 Then Return Nothing
        ' Each device element, root and embedded, is applied in document order to the same
        ' rootdevice.device, so embedded devices are applied after the root.
        For Each xmlNode As Xml.XmlNode In xmlNodeList
            DynamicTypeConversion.SetFieldValueFromXMLNodeList(rootdevice.device, xmlNode.ChildNodes)
        Next
        Return rootdevice

    End Function


    ''' <summary>
    ''' Binding to port 0 lets the system pick a free port, where unicast M-SEARCH replies arrive.
    ''' The 8192-byte buffer bounds each received datagram.
    ''' </summary>
    Private Sub InitSocket()
        Array.Resize(MuticastReceiveBuffer, 8192)
        MulticastSocket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        With MulticastSocket
            Call .SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, 1) '소켓은 주소의 재사용을 허용

            .ExclusiveAddressUse = False 'Local에서 돌릴때 자신의 메시지를 볼 수 있도록 한다.

            .MulticastLoopback = True '19080122'멀티캐스트 루프백 -> 추가함
            .EnableBroadcast = True '19080122'브로드캐스트 기능 활성화 -> 추가함
            .Bind(New IPEndPoint(UPnPCommon.MyIP(), 0))

            ' A first octet of 224 or more is the IPv4 multicast range, so a broadcast SSDP
            ' address skips joining; CloseSocket uses the same test to drop membership.
            If SSDPEp.Address.GetAddressBytes(0) >= 224 Then .SetSocketOption(SocketOptionLevel.IP,
                                  SocketOptionName.AddMembership,
                                  New MulticastOption(SSDPEp.Address))

            Call .BeginReceiveFrom(MuticastReceiveBuffer, 0, MuticastReceiveBuffer.Count, 0,
                                   New IPEndPoint(IPAddress.Any, 0),
                                   AddressOf SocketReceive,
                                   Nothing)
        End With
    End Sub
    Public Sub CloseSocket()
        If MulticastSocket IsNot Nothing Then
            If SSDPEp.Address.GetAddressBytes(0) >= 224 Then MulticastSocket.SetSocketOption(SocketOptionLevel.IP,
                                    SocketOptionName.DropMembership,
                                    New MulticastOption(SSDPEp.Address, UPnPCommon.MyIP()))
            MulticastSocket.Shutdown(SocketShutdown.Both)
            MulticastSocket.Close()
            MulticastSocket = Nothing
        End If
    End Sub
    Private MulticastSocket As Socket
    Private MuticastReceiveBuffer() As Byte
    ''' <summary>
    ''' The SSDP address from Config (the standard multicast group by default) and port.
    ''' </summary>
    Private SSDPEp As New IPEndPoint(IPAddress.Parse(cConfig.Values.SSDPMulticastAddress), 1900)

    Public Sub New()
        InitSocket()
    End Sub

#Region "브로드 캐스트 관련 변수 및 상수"
    Private inValue() As Byte = New Byte(3) {}
    Private outValue() As Byte = New Byte(3) {}
#End Region
End Class
