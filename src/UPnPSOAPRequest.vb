Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml
Imports System.Xml.Linq

Public Class UPnPSOAPRequest

    Private connectionManagerUri As Uri
    Private avTransportUri As Uri
    Private requestTimeOut As Integer

    ''' <summary>
    ''' Some AVTransport and ConnectionManager Actions
    ''' </summary>
    ''' <remarks></remarks>
    Enum SOAPActionRequestMethodType_Enum
        IgnoreReturnValue = 0
        SetAVTransportURI
        SetNextAVTransportURI
        Play
        Pause
        [Stop]
        GetPositionInfo
        GetProtocolInfo
        GetTransportInfo
        GetMediaInfoResponse
    End Enum

#Region "Event Definition"

    ''' <summary>
    ''' Provides the current position and the duration of the track
    ''' </summary>
    ''' <remarks></remarks>
    Public Event PositionInfoEvent(ByVal Position As String, ByVal Duration As String)

#End Region

    Public Sub SendGetProtocolInfo()

        ' This is the only action sent to the ConnectionManager service; all others go to
        ' AVTransport.
        SendAsyncRequest(connectionManagerUri, <uc:GetProtocolInfo xmlns:uc="urn:schemas-upnp-org:service:ConnectionManager:1"> </uc:GetProtocolInfo>, {}, SOAPActionRequestMethodType_Enum.GetProtocolInfo)

    End Sub


    Public Sub SendSetTransportURI(ByVal dataLocation As Uri)

        ' InstanceID "0" addresses the default AVTransport instance. Metadata is sent empty.
        SendAsyncRequest(avTransportUri, <ut:SetAVTransportURI xmlns:ut="urn:schemas-upnp-org:service:AVTransport:1"> </ut:SetAVTransportURI>, {"InstanceID", "0", "CurrentURI", dataLocation.AbsoluteUri, "CurrentURIMetaData", ""}, SOAPActionRequestMethodType_Enum.IgnoreReturnValue)

    End Sub


    Public Sub SendSetTransportURI(ByVal ContentItem As UPnPDIDL_Lite.ContainerItem)

        ' The item's res value becomes the URI, and its DIDL-Lite serialization goes as metadata.
        ' MakeSoapRequest HTML-encodes it, so the XML travels as escaped text.
        SendAsyncRequest(avTransportUri, <ut:SetAVTransportURI xmlns:ut="urn:schemas-upnp-org:service:AVTransport:1"> </ut:SetAVTransportURI>, {"InstanceID", "0", "CurrentURI", ContentItem.res.Value, "CurrentURIMetaData", UPnPDIDL_Lite.Serialize(ContentItem)}, SOAPActionRequestMethodType_Enum.IgnoreReturnValue)

    End Sub

    Public Sub SendSetNextTransportURI(ByVal dataLocation As Uri)

        SendAsyncRequest(avTransportUri, <ut:SetNextAVTransportURI xmlns:ut="urn:schemas-upnp-org:service:AVTransport:1"> </ut:SetNextAVTransportURI>, {"InstanceID", "0", "NextURI", dataLocation.AbsoluteUri, "NextURIMetaData", ""}, SOAPActionRequestMethodType_Enum.IgnoreReturnValue)

    End Sub


    Public Sub SendSetNextTransportURI(ByVal ContentItem As UPnPDIDL_Lite.ContainerItem)

        SendAsyncRequest(avTransportUri, <ut:SetNextAVTransportURI xmlns:ut="urn:schemas-upnp-org:service:AVTransport:1"> </ut:SetNextAVTransportURI>, {"InstanceID", "0", "NextURI", ContentItem.res.Value, "NextURIMetaData", UPnPDIDL_Lite.Serialize(ContentItem)}, SOAPActionRequestMethodType_Enum.IgnoreReturnValue)

    End Sub

    Public Sub SendPlay()

        ' Speed "1" requests normal playback speed.
        SendAsyncRequest(avTransportUri, <ut:Play xmlns:ut="urn:schemas-upnp-org:service:AVTransport:1"> </ut:Play>, {"InstanceID", "0", "Speed", "1"}, SOAPActionRequestMethodType_Enum.IgnoreReturnValue)

    End Sub

    Public Sub SendPause()

        ' Pause carries its own enum value rather than IgnoreReturnValue, though no Case handles
        ' its reply.
        SendAsyncRequest(avTransportUri, <ut:Pause xmlns:ut="urn:schemas-upnp-org:service:AVTransport:1"> </ut:Pause>, {"InstanceID", "0"}, SOAPActionRequestMethodType_Enum.Pause)

    End Sub

    Public Sub SendStop()

        SendAsyncRequest(avTransportUri, <ut:Stop xmlns:ut="urn:schemas-upnp-org:service:AVTransport:1"> </ut:Stop>, {"InstanceID", "0"}, SOAPActionRequestMethodType_Enum.Stop)

    End Sub

    Public Sub SendGetTransportInfo()

        SendAsyncRequest(avTransportUri, <ut:GetTransportInfo xmlns:ut="urn:schemas-upnp-org:service:AVTransport:1"> </ut:GetTransportInfo>, {"InstanceID", "0"}, SOAPActionRequestMethodType_Enum.GetTransportInfo)

    End Sub

    ''' <summary>
    ''' Each reply that parses raises PositionInfoEvent.
    ''' </summary>
    Public Sub SendGetPostionInfo()

        SendAsyncRequest(avTransportUri, <ut:GetPositionInfo xmlns:ut="urn:schemas-upnp-org:service:AVTransport:1"> </ut:GetPositionInfo>, {"InstanceID", "0"}, SOAPActionRequestMethodType_Enum.GetPositionInfo)

    End Sub

    Public Sub SendGetMediaInfo()

        ' Each reply that parses raises MediaInfoEvent with all its decoded fields.
        SendAsyncRequest(avTransportUri, <ut:GetMediaInfo xmlns:ut="urn:schemas-upnp-org:service:AVTransport:1"> </ut:GetMediaInfo>, {"InstanceID", "0"}, SOAPActionRequestMethodType_Enum.GetMediaInfoResponse)

    End Sub

#Region "Message Results Parser"

    Public Class UPnPGetProtocolInfo_define
        Public Source As String
        Public Sink As String
    End Class

    ''' <summary>
    ''' Decodes the Protocol Info XML response
    ''' </summary>
    ''' <param name="sResponse"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function DecodeProtocolInfo(ByVal sResponse As String) As UPnPGetProtocolInfo_define

        DecodeProtocolInfo = New UPnPGetProtocolInfo_define

        ' Load Xml response
        Dim doc As New XmlDocument

        Dim _bytes As Byte()
        _bytes = System.Text.Encoding.UTF8.GetBytes(sResponse)
        Dim _memorystream As MemoryStream = New MemoryStream(_bytes)
        ' Load the response
        doc.Load(_memorystream)


        ' get all childnodes
        ' decode them to the respective property of newly built 
        Dim childnodeList = doc.GetElementsByTagName("u:GetProtocolInfoResponse")

        For Each childnode As XmlNode In childnodeList
            Call DynamicTypeConversion.SetFieldValueFromXMLNodeList(DecodeProtocolInfo, childnode.ChildNodes)
        Next

        ' Nothing is returned only when no response element was found. If several are found, later
        ' ones write over the same object's fields.
        If childnodeList.Count = 0 Then Return Nothing

    End Function


    ''' <summary>
    ''' Field names mirror the argument names of the GetPositionInfo response.
    ''' </summary>
    Public Class UPnPPositionInfo_define
        Public Track As Integer
        Public TrackDuration As String
        Public TrackMetaData As String
        Public TrackUri As String
        Public RelTime As String
        Public AbsTime As String
        Public RelCount As String
        Public AbsCount As String
    End Class

    ''' <summary>
    ''' Decodes the Position Info XML response
    ''' </summary>
    ''' <param name="sResponse"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function DecodePositionInfo(ByVal sResponse As String) As UPnPPositionInfo_define

        DecodePositionInfo = New UPnPPositionInfo_define

        ' Load Xml response
        Dim doc As New XmlDocument

        Dim _bytes As Byte()
        _bytes = System.Text.Encoding.UTF8.GetBytes(sResponse)
        Dim _memorystream As MemoryStream = New MemoryStream(_bytes)
        ' Load the response
        doc.Load(_memorystream)


        ' get all childnodes
        ' decode them to the respective property of newly built 
        Dim childnodeList = doc.GetElementsByTagName("u:GetPositionInfoResponse")

        For Each childnode As XmlNode In childnodeList
            Call DynamicTypeConversion.SetFieldValueFromXMLNodeList(DecodePositionInfo, childnode.ChildNodes)
        Next

        If childnodeList.Count = 0 Then Return Nothing

    End Function


    Public Class UPnPGetTransportInfo_define
        Public CurrentTransportState As String
        Public CurrentTransportStatus As String
        Public CurrentSpeed As String
    End Class

    ''' <summary>
    ''' Decodes the Transport Info XML response
    ''' </summary>
    ''' <param name="sResponse"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function DecodeGetTransportInfo(ByVal sResponse As String) As UPnPGetTransportInfo_define

        DecodeGetTransportInfo = New UPnPGetTransportInfo_define

        ' Load Xml response
        Dim doc As New XmlDocument

        Dim _bytes As Byte()
        _bytes = System.Text.Encoding.UTF8.GetBytes(sResponse)
        Dim _memorystream As MemoryStream = New MemoryStream(_bytes)
        ' Load the response
        doc.Load(_memorystream)


        ' get all childnodes
        ' decode them to the respective property of newly built 
        Dim childnodeList = doc.GetElementsByTagName("u:GetTransportInfoResponse")

        For Each childnode As XmlNode In childnodeList
            Call DynamicTypeConversion.SetFieldValueFromXMLNodeList(DecodeGetTransportInfo, childnode.ChildNodes)
        Next

        If childnodeList.Count = 0 Then Return Nothing

    End Function

    ''' <summary>
    ''' Decodes the Media Info XML response
    ''' </summary>
    ''' <param name="sResponse"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function DecodeMediaInfo(ByVal sResponse As String) As UPnPMediaInfo_define

        DecodeMediaInfo = New UPnPMediaInfo_define

        ' Load Xml response
        Dim doc As New XmlDocument

        Dim _bytes As Byte()
        _bytes = System.Text.Encoding.UTF8.GetBytes(sResponse)
        Dim _memorystream As MemoryStream = New MemoryStream(_bytes)
        ' Load the response
        doc.Load(_memorystream)


        ' get all childnodes
        ' decode them to the respective property of newly built 
        Dim childnodeList = doc.GetElementsByTagName("u:GetMediaInfoResponse")

        For Each childnode As XmlNode In childnodeList
            Call DynamicTypeConversion.SetFieldValueFromXMLNodeList(DecodeMediaInfo, childnode.ChildNodes)
        Next

        If childnodeList.Count = 0 Then Return Nothing

    End Function

#End Region

#Region "Sync Request Handler"

    ''' <summary>
    ''' Sends a SoapRequest to p_URL with request in args. Default TimeOut
    ''' </summary>
    ''' <param name="requestUri"></param>
    ''' <param name="soapAction"></param>
    ''' <param name="args"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SendSyncRequest(ByRef requestUri As Uri, ByVal soapAction As XElement, args As String(), ByVal SOAPActionRequestMethodType As SOAPActionRequestMethodType_Enum, TimeoutMiliSec As Integer) As Boolean

        ' Generate Webrequest from SoapAction and Arguments
        Dim newRequest As HttpWebRequest = MakeSoapRequest(requestUri, soapAction, args)

        ' Ensure that null is not returned
        If newRequest Is Nothing Then Return False

        ' Any HTTP error status, e.g. 404 or a SOAP fault 500, surfaces as WebException and gives
        ' False.
        newRequest.Timeout = TimeoutMiliSec

        ' Try to get Response, can return error 404 if responder is wrong
        Try
            newRequest.GetResponse().Close()
        Catch ex As WebException
            Debug.Print(ex.Message)
            Return False
        End Try
        Return True
    End Function
#End Region

#Region "ASync Request Handler"

    ''' <summary>
    ''' One reader is created on the first send and then shared by every later request of this
    ''' instance.
    ''' </summary>
    Private WithEvents AsyncSOAPSender As AsyncRequest

    ''' <summary>
    ''' Asynchronous Version of SendSyncRequest(). Result of Request will be returned
    ''' over the info events
    ''' </summary>
    ''' <param name="requestUri"></param>
    ''' <param name="soapAction"></param>
    ''' <param name="args"></param>
    ''' <remarks></remarks>
    Private Sub SendAsyncRequest(ByRef requestUri As Uri, ByVal soapAction As XElement, args As String(), ByVal SOAPActionRequestMethodType As SOAPActionRequestMethodType_Enum)

        ' Initialize new Asynchronous Handler-Instance 
        If AsyncSOAPSender Is Nothing Then AsyncSOAPSender = New AsyncRequest

        ' Control actions (all but the Get queries) go out one after another, each once the reply
        ' to the one before has come: a Play sent on its own connection could otherwise reach the
        ' renderer before the SetAVTransportURI sent just before it. With none pending, the action
        ' goes out at once, on the caller's thread.
        If Not soapAction.Name.LocalName.StartsWith("Get") Then
            Dim uri As Uri = requestUri
            SyncLock AsyncSOAPSender
                If ControlActionsInOrder.IsCompleted Then
                    ControlActionsInOrder = SendRequest(uri, soapAction, args, SOAPActionRequestMethodType)
                Else
                    ControlActionsInOrder = ControlActionsInOrder.ContinueWith(Function(t) SendRequest(uri, soapAction, args, SOAPActionRequestMethodType)).Unwrap()
                End If
            End SyncLock
            Exit Sub
        End If
        SendRequest(requestUri, soapAction, args, SOAPActionRequestMethodType)
    End Sub

    ''' <summary>
    ''' The last of the control actions queued by SendAsyncRequest.
    ''' </summary>
    Private ControlActionsInOrder As Task = Task.CompletedTask

    Private Function SendRequest(requestUri As Uri, soapAction As XElement, args As String(), SOAPActionRequestMethodType As SOAPActionRequestMethodType_Enum) As Task
        ' Generate Webrequest from SoapAction and Arguments
        Dim newRequest As HttpWebRequest = MakeSoapRequest(requestUri, soapAction, args)

        ' if fail to build Request then return
        If newRequest Is Nothing Then Return Task.CompletedTask

        newRequest.Timeout = requestTimeOut

        ' According the Actionmethod code send the newly built Request
        Return AsyncSOAPSender.ReadAsync(newRequest, SOAPActionRequestMethodType)
    End Function

#End Region

#Region "Request Return Handler"

    Private Sub AsyncSOAPSender_ReadComplete(sResult As String, WEBRequest As HttpWebRequest, SOAPActionRequestMethodType As Integer) Handles AsyncSOAPSender.ReadComplete

        ' SOAPActionRequestMethodType carries the enum value that SendAsyncRequest passed to ReadAsync. Actions with
        ' no Case here, including Pause and Stop, have their replies dropped.
        Select Case CType(SOAPActionRequestMethodType, SOAPActionRequestMethodType_Enum)
            Case SOAPActionRequestMethodType_Enum.IgnoreReturnValue
            Case SOAPActionRequestMethodType_Enum.GetPositionInfo

                Dim PositionInfo = DecodePositionInfo(sResult)

                ' RelTime, the position within the current track, is passed as Position.
                If PositionInfo IsNot Nothing Then RaiseEvent PositionInfoEvent(PositionInfo.RelTime, PositionInfo.TrackDuration)

            Case SOAPActionRequestMethodType_Enum.GetTransportInfo

                Dim GetTransportInfo = DecodeGetTransportInfo(sResult)

                ' The caller gets only state and status; CurrentSpeed is decoded but not passed
                ' on.
                If GetTransportInfo IsNot Nothing Then RaiseEvent TransportInfoEvent(GetTransportInfo.CurrentTransportState, GetTransportInfo.CurrentTransportStatus)

            Case SOAPActionRequestMethodType_Enum.GetMediaInfoResponse

                Dim MediaInfo = DecodeMediaInfo(sResult)

                If MediaInfo IsNot Nothing Then RaiseEvent MediaInfoEvent(MediaInfo)

            Case SOAPActionRequestMethodType_Enum.GetProtocolInfo

                Dim GetProtocolInfo = DecodeProtocolInfo(sResult)

                If GetProtocolInfo IsNot Nothing Then RaiseEvent ProtocolInfoEvent(GetProtocolInfo)

        End Select

    End Sub


    Private Sub AsyncSOAPSender_ReadFail(WEBRequest As HttpWebRequest, SOAPActionRequestMethodType As Integer) Handles AsyncSOAPSender.ReadFail

        Debug.Print("READ FAIL")

        ' This is raised for failed reads as well as for requests that could not be built in
        ' MakeSoapRequest.
        RaiseEvent CommFailEvent(WEBRequest)

    End Sub

    Public Event TransportInfoEvent(State As String, Status As String)

    ''' <summary>
    ''' Field names mirror the argument names of the GetMediaInfo response.
    ''' </summary>
    Public Class UPnPMediaInfo_define
        Public NrTracks As Integer
        Public MediaDuration As String
        Public CurrentURI As String
        Public CurrentURIMetaData As String
        Public NextURI As String
        Public NextURIMetaData As String
        Public PlayMedium As String
        Public RecordMedium As String
        Public WriteStatus As String
    End Class

    Public Event MediaInfoEvent(MediaInfo As UPnPMediaInfo_define)

    Public Event ProtocolInfoEvent(ProtocolInfo As UPnPGetProtocolInfo_define)


    ''' <summary>
    ''' WEBRequest may be Nothing when the request could not be created.
    ''' </summary>
    Public Event CommFailEvent(WEBRequest As HttpWebRequest)


#End Region

#Region "Prepare Commands"

    ''' <summary>
    ''' Prepares a SOAP request from args for given action at url. 
    ''' </summary>
    ''' <param name="URL"></param>
    ''' <param name="soapAction"></param>
    ''' <param name="args"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function MakeSoapRequest(ByRef URL As Uri, ByVal soapAction As XElement, ByVal args As String()) As HttpWebRequest

        ' Define some base values
        Dim postData = ""

        ' Split well defined and documented urn specifier 
        Dim serviceType = soapAction.Name.NamespaceName
        ' serviceType receives the service URN (e.g. urn:schemas-upnp-org:service:AVTransport:1)
        ' and actionName receives the action's local name (e.g. Play). Both build the body
        ' element and the SOAPAction header.
        Dim actionName = soapAction.Name.LocalName

        ' Prepare Argument:Value Tuplelist for given arglist 
        Dim xArgs As New List(Of Tuple(Of String, String))
        ' args is read as name/value pairs, e.g. {"InstanceID", "0", "Speed", "1"} gives two
        ' pairs. An empty array gives a body with no arguments. An odd length throws
        ' IndexOutOfRangeException outside the Try, so it reaches the caller.
        For i As Integer = 0 To args.Length - 1 Step 2
            xArgs.Add(Tuple.Create(args(i), args(i + 1)))
        Next

        ' The XML-Based postData for Tuplelist of Arguments for given Service and Action
        postData = "<?xml version=""1.0""?>" & vbNewLine & _
                  "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/"" s:encodingStyle=""http://schemas.xmlsoap.org/soap/encoding/"">" & vbNewLine & _
                  "  <s:Body>" & vbNewLine & _
                  "    <u:" & actionName & " xmlns:u=""" & serviceType & """>" & vbNewLine & _
                  String.Join(vbNewLine,
                    xArgs.Select(Function(arg) "      <" & WebUtility.HtmlEncode(arg.Item1) & ">" &
                                               WebUtility.HtmlEncode(arg.Item2) & "</" & WebUtility.HtmlEncode(arg.Item1) & ">"
                                ).Concat({""})) & vbNewLine & _
                  "    </u:" & actionName & ">" & vbNewLine & _
                  "  </s:Body>" & vbNewLine & _
                  "</s:Envelope>" & vbNewLine

        ' Initialize new HTTPRequest
        Dim objHTTPrequest As HttpWebRequest = Nothing

        ' MakeSoapRequest following definitions and return
        Try

            ' Initialize new Request Instance with url for sending
            objHTTPrequest = WebRequest.Create(URL)

            ' Settings for connection up to Adapter
            objHTTPrequest.Accept = "*/*"
            objHTTPrequest.AllowAutoRedirect = True
            objHTTPrequest.UserAgent = "http_requester/0.1"
            objHTTPrequest.Timeout = requestTimeOut

            ' Settings for Read/Write
            objHTTPrequest.Method = "POST"
            ' Each command opens and closes its own connection.
            objHTTPrequest.KeepAlive = False
            If Not objHTTPrequest.TransferEncoding Is Nothing Then Debug.Print(objHTTPrequest.TransferEncoding.ToString)
            objHTTPrequest.ContentType = "text/xml; charset=""utf-8"""
            ' The body's length is known and sent as Content-Length; a chunked body could hang in
            ' Mono's request stream.
            objHTTPrequest.SendChunked = False

            ' Header for command request
            objHTTPrequest.Headers.Add("SOAPAction", """" & soapAction.Name.NamespaceName & "#" & soapAction.Name.LocalName & """")

            ' Post encoding as UTF8
            Dim encoding As UTF8Encoding = New UTF8Encoding()
            Dim byteData As Byte() = encoding.GetBytes(postData)

            ' prepare request for posting postData encoded as byteData
            objHTTPrequest.ContentLength = byteData.Length
            ' The body is written here, on the caller's thread and bounded by requestTimeOut. Only
            ' the response is left for the asynchronous reader.
            Dim postStream As Stream = objHTTPrequest.GetRequestStream()

            ' write the encoded PostData
            postStream.Write(byteData, 0, byteData.Length)

            ' and close and return
            postStream.Close()

            ' Return result
            Return objHTTPrequest

        Catch ex As Exception
            ' objHTTPrequest is still Nothing if WebRequest.Create failed, so CommFailEvent
            ' handlers must accept a Nothing request.
            RaiseEvent CommFailEvent(objHTTPrequest)
            Debug.Print("An error occurred: " + ex.Message)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' This constructor leaves both service URIs Nothing. Every Send then fails inside
    ''' MakeSoapRequest and raises CommFailEvent with Nothing.
    ''' </summary>
    Public Sub New(ByVal TimeOut As Integer)

        Me.requestTimeOut = TimeOut

    End Sub

    Public Sub New(avUri As Uri, connectionUri As Uri)

        connectionManagerUri = connectionUri
        avTransportUri = avUri

        ' The default timeout is 1000 milliseconds.
        requestTimeOut = 1000
    End Sub

#End Region


End Class
