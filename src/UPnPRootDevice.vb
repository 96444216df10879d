' Models a UPnP root device description and builds the SSDP and event-subscription text messages
' that announce the device and answer requests for it. A root device is either created empty and
' then filled from a remote description by Deserialize, or created with a location and then set up
' as a media renderer or media server. That setup assigns the UUID, the services and the identity
' strings. The message builders read shared state (LocationURI, CacheControlMaxAge and
' device.UDN), so the device must be set up or filled before any message is built. Serialize
' writes the description back out with the UPnP root element and namespaces.
Imports System.IO
Imports System.Xml.Serialization
Imports System.Xml

<Serializable()>
<XmlRoot("root")>
Public Class UPnPRootDevice

    Enum UPnPDeviceType_enum
        none
        MediaServer
        MediaRenderer
        MediaController
    End Enum
    ''' <summary>
    ''' NOTIFYMessage and byebyeMessage paste these member names into their NT and USN strings. The
    ''' media and service names must therefore keep their exact spelling, while rootdevice and uuid
    ''' have their own branches.
    ''' </summary>
    Enum NOTIFYName_enum
        rootdevice
        uuid
        MediaServer
        MediaRenderer
        ConnectionManager
        AVTransport
        RenderingControl
        ContentDirectory
    End Enum
    ''' <summary>
    ''' none is the default value. It remains when a message has no ST line, or when the ST value
    ''' matches none of the known prefixes.
    ''' </summary>
    Enum SearchTarget_enum
        none
        all
        rootdevice
        uuid
        urn
    End Enum
    Public specVersion As UPnPSpecVersion

    Public device As UPnPDevice

    ''' <summary>
    ''' LocationURI, UUID and CacheControlMaxAge are runtime state kept out of the description XML.
    ''' LocationURI is the base for icon URLs and the Location header.
    ''' </summary>
    <NonSerialized>
    <XmlIgnore()>
    Public LocationURI As Uri
    ''' <summary>
    ''' Assigned by SetAsMediaRenderer and SetAsMediaServer, and embedded in every service URL and
    ''' in the UDN.
    ''' </summary>
    <NonSerialized>
    <XmlIgnore>
    Public UUID As String
    ''' <summary>
    ''' Both constructors set this to 1800, and it feeds the max-age value in responses and alive
    ''' notifications.
    ''' </summary>
    <NonSerialized>
    <XmlIgnore()>
    Public CacheControlMaxAge As Integer

    Public Class SearchTarget_Type
        Public SearchTarget As SearchTarget_enum
        Public STValue As String
        ''' <summary>
        ''' Splits the message on CRLF and looks for lines starting with "ST:", ignoring case,
        ''' keeping the trimmed value after the colon. The prefix tests run in order and the first
        ''' match wins. For example, "ST: urn:schemas-upnp-org:device:MediaRenderer:1" gives urn,
        ''' with the whole value in STValue. Each ST line overwrites STValue, but SearchTarget
        ''' changes only when a prefix matches. With no ST line, STValue stays Nothing.
        ''' </summary>
        Public Sub New(message As String)
            'Get SearchTarget/DeviceType
            Dim sMessage() = Split(message, vbCrLf)
            For idx = 0 To sMessage.Count - 1
                If sMessage(idx).ToUpper.StartsWith("ST:".ToUpper) Then
                    STValue = sMessage(idx).Substring("ST:".Length).Trim
                    If STValue.ToUpper.StartsWith("ssdp:all".ToUpper) Then
                        SearchTarget = SearchTarget_enum.all
                    ElseIf STValue.ToUpper.StartsWith("uuid:".ToUpper) Then
                        SearchTarget = SearchTarget_enum.uuid
                    ElseIf STValue.ToUpper.StartsWith("upnp:rootdevice".ToUpper) Then
                        SearchTarget = SearchTarget_enum.rootdevice
                    ElseIf STValue.ToUpper.StartsWith("urn:".ToUpper) Then
                        SearchTarget = SearchTarget_enum.urn
                    End If
                End If
            Next
        End Sub
    End Class
    ''' <summary>
    ''' Created only by SetAsMediaServer and never serialized.
    ''' </summary>
    <NonSerialized>
    <XmlIgnore()>
    Public ContentDirectory As UPnPContentDirectory


    ''' <summary>
    ''' Runs a case-insensitive substring test on device.deviceType, checking server, then renderer,
    ''' then controller. For example, "urn:schemas-upnp-org:device:MediaRenderer:1" gives
    ''' MediaRenderer, and a type containing none of the three names gives none.
    ''' </summary>
    Public Function GetDeviceType() As UPnPDeviceType_enum
        'device.deviceType
        Dim deviceType As String = device.deviceType.ToUpper
        If deviceType.Contains("MediaServer".ToUpper) Then
            Return UPnPDeviceType_enum.MediaServer
        ElseIf deviceType.Contains("MediaRenderer".ToUpper) Then
            Return UPnPDeviceType_enum.MediaRenderer
        ElseIf deviceType.Contains("MediaController".ToUpper) Then
            Return UPnPDeviceType_enum.MediaController
        Else
            Return UPnPDeviceType_enum.none
        End If
    End Function

    ''' <summary>
    ''' Finds a service by the tail of its serviceId. For example,
    ''' "urn:upnp-org:serviceId:AVTransport" ends with "AVTransport", so the enum names must match
    ''' the ids. An empty service list, or a type not in it, gives Nothing.
    ''' </summary>
    Public Function GetServiceURL(ServiceType As UPnPDevice.service.ServiceType_Enum,
                                  URLType As UPnPDevice.service.URLType_Enum) As String
        If device.serviceList.Count = 0 Then Return Nothing
        For idx = 0 To device.serviceList.Count - 1
            With device.serviceList(idx)
                ' EndsWith here is case-sensitive, so the enum name must match the serviceId tail
                ' exactly.
                If .serviceId.EndsWith(ServiceType.ToString) Then
                    '찾았다! 이 놈이다.
                    Select Case URLType
                        Case UPnPDevice.service.URLType_Enum.control
                            Return .controlURL
                        Case UPnPDevice.service.URLType_Enum.[event]
                            Return .eventSubURL
                        Case UPnPDevice.service.URLType_Enum.SCPD
                            Return .SCPDURL
                    End Select
                End If
            End With
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Assigns a new list instead of clearing the old one, so any reference taken earlier still
    ''' holds the old icons.
    ''' </summary>
    Public Sub ClearIconList()
        device.iconList = New List(Of UPnPDevice.icon)
    End Sub

    ''' <summary>
    ''' The icon's url is the file path relative to the start-up folder. A file that fails to load
    ''' still adds an icon, with its fields unset.
    ''' </summary>
    Public Sub AddIcon(pngFilePath As String) '파일경로 입력
        device.iconList.Add(New UPnPDevice.icon(pngFilePath))
    End Sub
    Public Sub AddIcon(img As Image, sURL As String) '이미지 입력
        device.iconList.Add(New UPnPDevice.icon(img, sURL))
    End Sub

    ''' <summary>
    ''' Picks the icon whose width is closest to the requested width, ignoring height, and resolves
    ''' its url against LocationURI. For example, widths 48, 120 and 32 against a requested 64 give
    ''' distances 16, 56 and 32, so the 48-pixel icon wins. List.Sort is not stable, so when two
    ''' distances tie, either icon may be returned.
    ''' </summary>
    Public Function GetBestFitSizeIconURI(iconSize As Size) As Uri

        If device.iconList Is Nothing Then Return Nothing
        If device.iconList.Count = 0 Then Return Nothing

        Dim candidates As New List(Of KeyValuePair(Of Uri, Integer))

        For x = 0 To device.iconList.Count - 1
            Dim item = New KeyValuePair(Of Uri, Integer)(
                    New Uri(LocationURI, device.iconList(x).url),
                        Math.Abs(device.iconList(x).width - iconSize.Width))
            candidates.Add(item)
        Next
        candidates.Sort(AddressOf CompareByWidthDistance)
        Return candidates(0).Key
    End Function

    ''' <summary>
    ''' Orders candidates by ascending width distance, which puts the closest icon at index 0 after
    ''' sorting.
    ''' </summary>
    Private Function CompareByWidthDistance(X As KeyValuePair(Of Uri, Integer),
                             Y As KeyValuePair(Of Uri, Integer)) As Integer
        Return X.Value.CompareTo(Y.Value)
    End Function
    ''' <summary>
    ''' Rebuilds the device as a renderer. It takes the UUID from cConfig.Values, empties the icon
    ''' and service lists, and registers RenderingControl, ConnectionManager and AVTransport, whose
    ''' URLs all embed the UUID. Icons added before this call are discarded, so add icons after it.
    ''' </summary>
    Public Sub SetAsMediaRenderer()
        UUID = cConfig.Values.MediaRender_UUID
        With device
            .iconList = New List(Of UPnPDevice.icon)
            .serviceList = New List(Of UPnPDevice.service)
            .serviceList.Add(New UPnPDevice.service(UPnPDevice.service.ServiceType_Enum.RenderingControl, UUID.ToString))
            .serviceList.Add(New UPnPDevice.service(UPnPDevice.service.ServiceType_Enum.ConnectionManager, UUID.ToString))
            .serviceList.Add(New UPnPDevice.service(UPnPDevice.service.ServiceType_Enum.AVTransport, UUID.ToString))
            .deviceType = "urn:schemas-upnp-org:device:MediaRenderer:1"
            ' Appending the user and machine names gives different installations different names.
            .friendlyName = "Talviren Audio Media Renderer " + String.Format("({0}) [{1}]", Environment.UserName, Environment.MachineName)
            .manufacturer = "Talviren Audio Ltd"
            .manufacturerURL = "http://www.bannaudio.example"
            .modelDescription = "Media Renderer"
            .modelName = "Talviren UPnP Renderer"
            .modelURL = "http://www.bannaudio.example"
            .modelNumber = "1.0"
            ' The "uuid:" form of the UDN is the prefix used in every USN header.
            .UDN = String.Format("uuid:{0}", UUID)
        End With
    End Sub
    ''' <summary>
    ''' Works like SetAsMediaRenderer, but first creates a fresh ContentDirectory and registers only
    ''' ContentDirectory and ConnectionManager.
    ''' </summary>
    Public Sub SetAsMediaServer()
        ContentDirectory = New UPnPContentDirectory
        UUID = cConfig.Values.MediaServer_UUID
        With device
            .iconList = New List(Of UPnPDevice.icon)
            .serviceList = New List(Of UPnPDevice.service)
            .serviceList.Add(New UPnPDevice.service(UPnPDevice.service.ServiceType_Enum.ContentDirectory, UUID.ToString))
            .serviceList.Add(New UPnPDevice.service(UPnPDevice.service.ServiceType_Enum.ConnectionManager, UUID.ToString))

            .deviceType = "urn:schemas-upnp-org:device:MediaServer:1"
            .friendlyName = "Talviren Audio Media Server " + String.Format("({0}) [{1}]", Environment.UserName, Environment.MachineName)
            .manufacturer = "Talviren Audio Ltd"
            .manufacturerURL = "http://www.bannaudio.example"
            .modelDescription = "Media Server"
            .modelName = "Talviren UPnP Server"
            .modelURL = "http://www.bannaudio.example"
            .modelNumber = "1.0"
            .UDN = String.Format("uuid:{0}", UUID)
        End With
    End Sub
    ''' <summary>
    ''' Builds the reply to a search. STstring is echoed both in the ST header and as the USN
    ''' suffix; for example, UDN "uuid:abc" with ST "upnp:rootdevice" gives USN
    ''' "uuid:abc::upnp:rootdevice". The final empty line ends the headers, and Content-Length 0
    ''' declares that no body follows.
    ''' </summary>
    Public Function MSearchResponse(STstring As String) As String
        Dim result As String = ""
        With device
            'Response Message
            result &= "HTTP/1.1 200 OK" & vbCrLf
            result &= "Location: " & LocationURI.ToString & vbCrLf
            result &= "Cache-Control: max-age=" & CacheControlMaxAge.ToString & vbCrLf
            result &= "EXT: " & vbCrLf
            result &= "ST: " & STstring & vbCrLf
            result &= "USN: " & .UDN & "::" & STstring & vbCrLf
            result &= "Server: Windows-NT/5.1, UPnP/1.0" & vbCrLf
            result &= "Content-Length: 0" & vbCrLf
            result &= vbCrLf
        End With
        Return result
    End Function
    ''' <summary>
    ''' The SID header is the caller's id with a "uuid:" prefix, and TIMEOUT is fixed at 1800
    ''' seconds. The Date header is converted to UTC and then formatted with "r", the RFC 1123
    ''' pattern.
    ''' </summary>
    Public Function SUBSCRIBEResponse(remoteHostUUID As String) As String
        Dim result As String = ""
        With device
            'Response Message
            result &= "HTTP/1.1 200 OK" & vbCrLf
            result &= "Date: " & DateTime.Now.ToUniversalTime.ToString("r") & vbCrLf
            result &= "Server: Windows-NT/5.1, UPnP/1.0" & vbCrLf
            result &= "SID: " & String.Format("uuid:{0}", remoteHostUUID) & vbCrLf
            result &= "Content-Length: 0" & vbCrLf
            result &= "TIMEOUT: Second-1800" & vbCrLf
            result &= vbCrLf
        End With
        Return result
    End Function
    ''' <summary>
    ''' Matches the subscribe reply except that it has no TIMEOUT header and the SID prefix is
    ''' upper-case.
    ''' </summary>
    Public Function UNSUBSCRIBEResponse(remoteHostUUID As String) As String
        Dim result As String = ""
        With device
            'Response Message
            result &= "HTTP/1.1 200 OK" & vbCrLf
            result &= "Date: " & DateTime.Now.ToUniversalTime.ToString("r") & vbCrLf
            result &= "Server: Windows-NT/5.1, UPnP/1.0" & vbCrLf
            result &= "SID: " & String.Format("UUID:{0}", remoteHostUUID) & vbCrLf
            result &= "Content-Length: 0" & vbCrLf
            result &= vbCrLf
        End With
        Return result
    End Function
    ''' <summary>
    ''' Builds one ssdp:alive notification for the SSDP multicast group, so a full announcement
    ''' needs one call per name. uuid uses the bare UDN for both NT and USN, and rootdevice pairs
    ''' the UDN with "upnp:rootdevice". MediaServer and MediaRenderer give device URNs, and every
    ''' other name gives a service URN. For example, AVTransport gives NT
    ''' "urn:schemas-upnp-org:service:AVTransport:1" and USN equal to the UDN plus "::" plus that
    ''' URN.
    ''' </summary>
    Public Function NOTIFYMessage(ServiceName As NOTIFYName_enum)
        Dim result As String = ""
        With device
            result &= "NOTIFY * HTTP/1.1" & vbCrLf
            result &= "Host: 239.255.255.250:1900" & vbCrLf
            result &= "Location: " & LocationURI.ToString & vbCrLf
            result &= "NTS: ssdp:alive" & vbCrLf
            result &= "Cache-Control: max-age=" & CacheControlMaxAge.ToString & vbCrLf
            result &= "Server: Windows-NT/5.1, UPnP/1.0" & vbCrLf

            Select Case ServiceName
                Case NOTIFYName_enum.uuid
                    result &= "USN: " & .UDN & vbCrLf
                    result &= "NT: " & .UDN & vbCrLf
                Case NOTIFYName_enum.rootdevice
                    Dim sMessage = String.Format("upnp:rootdevice")
                    result &= "USN: " & .UDN & "::" & sMessage & vbCrLf
                    result &= "NT: " & sMessage & vbCrLf

                Case NOTIFYName_enum.MediaServer,
                     NOTIFYName_enum.MediaRenderer
                    'urn:schemas-upnp-org:device:MediaServer:1
                    'urn:schemas-upnp-org:device:MediaRenderer:1
                    Dim TYPE_VERSION = String.Format("urn:schemas-upnp-org:device:{0}:1", ServiceName.ToString())
                    result &= "USN: " & .UDN & "::" & TYPE_VERSION & vbCrLf
                    result &= "NT: " & TYPE_VERSION & vbCrLf
                Case Else

                    'ConnectionManager
                    'urn:schemas-upnp-org:service:ConnectionManager:1
                    'AVTransport 
                    'urn:schemas-upnp-org:service:AVTransport:1
                    'RenderingControl
                    'urn:schemas-upnp-org:service:RenderingControl:1
                    'ContentDirectory
                    'urn:schemas-upnp-org:service:ContentDirectory:1

                    Dim TYPE_VERSION = String.Format("urn:schemas-upnp-org:service:{0}:1", ServiceName.ToString())
                    result &= "USN: " & .UDN & "::" & TYPE_VERSION & vbCrLf
                    result &= "NT: " & TYPE_VERSION & vbCrLf

            End Select
            result &= vbCrLf
        End With
        Return result
    End Function

    ''' <summary>
    ''' Uses the same NT and USN choices as NOTIFYMessage, but leaves out the Location,
    ''' Cache-Control and Server headers.
    ''' </summary>
    Public Function byebyeMessage(ServiceName As NOTIFYName_enum) As String
        Dim result As String = ""


        With device
            result &= "NOTIFY * HTTP/1.1" & vbCrLf
            result &= "Host: 239.255.255.250:1900" & vbCrLf
            result &= "NTS: ssdp:byebye" & vbCrLf

            Select Case ServiceName
                Case NOTIFYName_enum.uuid
                    result &= "USN: " & .UDN & vbCrLf
                    result &= "NT: " & .UDN & vbCrLf
                Case NOTIFYName_enum.rootdevice
                    Dim sMessage = String.Format("upnp:rootdevice")
                    result &= "USN: " & .UDN & "::" & sMessage & vbCrLf
                    result &= "NT: upnp:rootdevice" & vbCrLf
                Case NOTIFYName_enum.MediaServer,
                     NOTIFYName_enum.MediaRenderer
                    'urn:schemas-upnp-org:device:MediaServer:1
                    'urn:schemas-upnp-org:device:MediaRenderer:1
                    result &= "USN: " & .UDN & "::" &
                        String.Format("urn:schemas-upnp-org:device:{0}:1", ServiceName.ToString()) & vbCrLf

                    result &= "NT: " & String.Format("urn:schemas-upnp-org:device:{0}:1", ServiceName.ToString()) & vbCrLf

                Case Else

                    'ConnectionManager
                    'urn:schemas-upnp-org:service:ConnectionManager:1
                    'AVTransport 
                    'urn:schemas-upnp-org:service:AVTransport:1
                    'RenderingControl
                    'urn:schemas-upnp-org:service:RenderingControl:1
                    'ContentDirectory
                    'urn:schemas-upnp-org:service:ContentDirectory:1

                    result &= "USN: " & .UDN & "::" &
                        String.Format("urn:schemas-upnp-org:service:{0}:1", ServiceName.ToString()) & vbCrLf
                    result &= "NT: " & String.Format("urn:schemas-upnp-org:service:{0}:1", ServiceName.ToString()) & vbCrLf

            End Select
            result &= vbCrLf
        End With


        Return result
    End Function

#Region "Serialize/Deserialize"
    ''' <summary>
    ''' Sets LocationURI first, so icon URLs resolve against the remote location even if a later
    ''' step returns False. GetElementsByTagName searches the whole document, so icon and service
    ''' elements nested at any depth are all collected.
    ''' </summary>
    Public Function Deserialize(sResult As String, RemoteURI As Uri) As Boolean

        LocationURI = RemoteURI

        '// Reference:
        '// http://upnp.org/specs/arch/UPnP-arch-DeviceArchitecture-v1.0.pdf
        Dim XmlDoc = New System.Xml.XmlDocument()
        ' LoadXml throws XmlException when the text is not well-formed XML.
        XmlDoc.LoadXml(sResult)

        'Get SpecVersion
        Dim TagList = XmlDoc.GetElementsByTagName("specVersion")

        DynamicTypeConversion.SetFieldValueFromXMLNodeList(specVersion, TagList.Item(0).ChildNodes)

        'Get photoList
        TagList = XmlDoc.GetElementsByTagName("icon")
        ' The icon list is replaced before the service check, so a False return can still leave
        ' the icons changed.
        device.iconList = New List(Of UPnPDevice.icon)
        For Each item As XmlNode In TagList
            Dim icon As New UPnPDevice.icon
            DynamicTypeConversion.SetFieldValueFromXMLNodeList(icon, item.ChildNodes)
            If icon IsNot Nothing Then
                device.iconList.Add(icon)
            End If
        Next

        'Get Device Service List
        TagList = XmlDoc.GetElementsByTagName("service")
        If TagList.Count = 0 Then
            Return False
        End If
        ' The service list is cleared in place only after at least one service element is found.
        device.serviceList.Clear()
        For Each item As XmlNode In TagList
            Dim s As New UPnPDevice.service
            DynamicTypeConversion.SetFieldValueFromXMLNodeList(s, item.ChildNodes)
            If s IsNot Nothing Then
                device.serviceList.Add(s)
            End If
        Next

        TagList = XmlDoc.GetElementsByTagName("device")
        If TagList.Count = 0 Then
            Return False
        End If
        ' Every device element found anywhere in the document is applied to the same device object
        ' in document order.
        For Each item As XmlNode In TagList
            DynamicTypeConversion.SetFieldValueFromXMLNodeList(device, item.ChildNodes)
        Next
        Return True
    End Function
    ''' <summary>
    ''' Serializes with XmlSerializer, then replaces the first two lines: the declaration, which a
    ''' StringWriter labels UTF-16, and the root start tag. The new root tag carries the UPnP device
    ''' and DLNA namespaces. This depends on the declaration and the root start tag being the first
    ''' two lines of the output.
    ''' </summary>
    Public Function Serialize() As String
        Dim serializer As New System.Xml.Serialization.XmlSerializer(Me.GetType)
        Using writer = New StringWriter()
            serializer.Serialize(writer, Me)
            ' Splitting on both CR and LF with empty entries removed turns each CRLF into a single
            ' break, and the lines are rejoined with CRLF.
            Dim lines = writer.ToString().Split(vbCrLf.ToCharArray(), StringSplitOptions.RemoveEmptyEntries)

            lines(0) = "<?xml version=""1.0"" encoding=""UTF-8""?>"
            lines(1) = "<root xmlns=""urn:schemas-upnp-org:device-1-0"" xmlns:dlna=""urn:schemas-dlna-org:device-1-0"">"

            Return String.Join(vbCrLf, lines)
        End Using
    End Function
#End Region


    ''' <summary>
    ''' XmlSerializer uses this constructor, which leaves specVersion and device unset.
    ''' </summary>
    Public Sub New()
        CacheControlMaxAge = 1800
    End Sub
    ''' <summary>
    ''' Sets up a local device with spec version 1.0 and an empty description, ready for
    ''' SetAsMediaRenderer or SetAsMediaServer.
    ''' </summary>
    Public Sub New(newLocationURI As Uri)
        CacheControlMaxAge = 1800
        specVersion = New UPnPSpecVersion(1, 0)
        device = New UPnPDevice
        LocationURI = newLocationURI
    End Sub

End Class
