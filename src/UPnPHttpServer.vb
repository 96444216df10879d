Imports System.IO
Imports System.Text
Imports System.Threading

''' <summary>
''' The HTTP side of the renderer and of the media server, on UPnPBaseServer's connections: the
''' device description, SCPDs and icons, SOAP control, GENA subscriptions and the media server's
''' tracks. Each request is answered on a thread-pool thread, and the connection is then closed.
''' </summary>
Public Class UPnPHttpServer
    Inherits UPnPBaseServer

    ''' <summary>
    ''' STOP is bracketed because Stop is a Visual Basic keyword. ProcessSOAP pairs each command
    ''' with its own wait handle and error message in UPnPCommon.
    ''' </summary>
    Public Enum PlayControlCommand_enum
        PLAY
        [STOP]
        PAUSE
    End Enum
    ''' <summary>
    ''' Raised for a control point's Play, Stop or Pause. The handler carries it out and then sets
    ''' the command's wait handle in UPnPCommon, with its error message if it failed.
    ''' </summary>
    Public Event PlayControl(command As PlayControlCommand_enum)

    Public RootDevice As UPnPRootDevice
    ''' <summary>
    ''' Nothing on the media server. GetPositionInfo and GetMediaInfo read Duration and
    ''' CurrentPosition from it.
    ''' </summary>
    Private Player As UPnPNetworkPlayer
    ''' <summary>
    ''' Holds each evented service's state and subscribers. ProcessSOAP changes the AVTransport
    ''' state, and ProcessSubscribe registers subscribers here.
    ''' </summary>
    Private EventNotify As UPnPEventNotify
    ''' <summary>
    ''' Ten seconds for the PlayControl handler to signal; after that the action answers with error
    ''' 501.
    ''' </summary>
    Private Const PlayControlTimeOutmsec As Integer = 10000
    ''' <summary>
    ''' Owns the threads that stream media-server files. SendFile takes one per request, and
    ''' StopServer closes them all.
    ''' </summary>
    Private FileTransfer As New TCPFileTransferThreadPoolManager

    ''' <summary>
    ''' Also stops the media server's transfers that are still running.
    ''' </summary>
    Public Shadows Sub StopServer()
        ' Shadows hides the base method rather than overriding it, so this runs only when called
        ' through a UPnPHttpServer reference. Transfers are closed before the base server stops.
        FileTransfer.Close()
        MyBase.StopServer()
    End Sub

    ''' <summary>
    ''' Player is Nothing for the media server. The renderer's player shares the AVTransport state
    ''' that the events publish.
    ''' </summary>
    Public Sub SetImportantDevice(Device As UPnPRootDevice, Player As UPnPNetworkPlayer, EventNotify As UPnPEventNotify)
        RootDevice = Device
        Me.Player = Player
        Me.EventNotify = EventNotify
        ' Only the renderer passes a Player. The media server's EventNotify creates no AVTransport
        ' service, so the check keeps that Nothing from being read.
        If Player IsNot Nothing Then Player.AVTransport = EventNotify.AVTransport.Message
    End Sub

    ''' <summary>
    ''' http://address:port/ of the running server; the description is served at its root.
    ''' </summary>
    Public Function GetLocationURI() As Uri
        ' IPAddress and Port come from UPnPBaseServer. The trailing slash lets ProcessGet build
        ' track URLs by appending the path without its leading slash.
        Return New Uri(String.Format("http://{0}:{1}/", IPAddress, Port))
    End Function

    Public Function GetHostAddress() As Net.IPAddress
        Return IPAddress
    End Function

    ''' <summary>
    ''' The last of the control actions queued by UPnPHttpServer_DataReceived.
    ''' </summary>
    Private ActionsInOrder As Task = Task.CompletedTask

    ''' <summary>
    ''' sender is copied to a local because a lambda may not capture a ByRef parameter.
    ''' </summary>
    Private Sub UPnPHttpServer_DataReceived(ByRef sender As UPnPUserConnection, Data As String) Handles MyBase.DataReceived
        Dim connection As UPnPUserConnection = sender
        ' SOAP actions other than the Get queries are carried out one after another in arrival
        ' order, so a Play sent right after SetAVTransportURI finds the new URI.
        If Data.StartsWith("POST ") AndAlso Not Data.Contains("#Get") Then
            ' ContinueWith starts each such action after the previous one, whatever its outcome.
            ' ProcessRequest catches its own errors, so one failing action does not stop the
            ' chain. A POST that contains "#Get" anywhere, as a SOAPACTION ending in
            ' #GetPositionInfo does, skips the chain.
            ActionsInOrder = ActionsInOrder.ContinueWith(Sub(t) ProcessRequest(connection, Data))
            Exit Sub
        End If
        ' Everything else, GET, SUBSCRIBE and the Get queries, runs in parallel on the thread
        ' pool.
        ThreadPool.QueueUserWorkItem(Sub() ProcessRequest(connection, Data))
    End Sub

    Private Sub ProcessRequest(sender As UPnPUserConnection, Data As String)
        Try
            Dim head As String = GetBeforeString(Data, vbCrLf & vbCrLf)
            ' head ends where the blank line begins; the 4 skipped characters are that CR LF CR
            ' LF.
            Dim body As String = Data.Substring(head.Length + 4)
            ' A request line such as "GET / HTTP/1.1" splits into method, path and version.
            Dim requestLine() As String = Split(Split(head, vbCrLf)(0), " ")
            Dim path As String = requestLine(1)
            ' e.g. "/AVTransport/<UUID>/control.xml" gives "AVTransport".
            Dim serviceName As String = path.Split("/"c)(1)
            ' For the root path "/" the split yields two empty strings, so serviceName is "".
            Select Case requestLine(0).ToUpper
                Case "GET", "HEAD"
                    ProcessGet(sender, path, serviceName, head, requestLine(0).ToUpper = "HEAD")
                Case "POST"
                    ProcessSOAP(sender, serviceName, head, body)
                Case "SUBSCRIBE", "UNSUBSCRIBE"
                    ProcessSubscribe(sender, serviceName, Data)
                Case Else
                    SendResponse(sender, "405 Method Not Allowed")
            End Select
        Catch ex As Exception
            Debug.Print("UPnPHttpServer request error:{0}", ex.Message)
            ' Any failure, a malformed request line included, is answered with 500, and
            ' SendResponse then closes the connection.
            SendResponse(sender, "500 Internal Server Error")
        End Try
    End Sub

#Region "GET"
    ''' <summary>
    ''' Checks run in order: device description, SCPD, icon, then the media server's tracks and
    ''' album art; anything else gets 404. HeadOnly sends the same headers without a body.
    ''' </summary>
    Private Sub ProcessGet(sender As UPnPUserConnection, path As String, serviceName As String, head As String, HeadOnly As Boolean)
        If path = "/" Then
            SendResponse(sender, "200 OK", "text/xml; charset=""utf-8""", Encoding.UTF8.GetBytes(RootDevice.Serialize), HeadOnly)
            Exit Sub
        End If
        ' GetSCPD gives Nothing for a service this device type lacks, so such a scpd.xml request
        ' falls through to the later checks.
        If path.EndsWith("/scpd.xml") AndAlso GetSCPD(serviceName) IsNot Nothing Then
            SendResponse(sender, "200 OK", "text/xml; charset=""utf-8""", Encoding.UTF8.GetBytes(GetSCPD(serviceName)), HeadOnly)
            Exit Sub
        End If
        ' Icons are matched by comparing their url string exactly with the request path.
        Dim icon As UPnPDevice.icon = RootDevice.device.iconList.Find(Function(i) i.url = path)
        If icon IsNot Nothing Then
            SendResponse(sender, "200 OK", icon.mimetype, icon.WriteToByteArray, HeadOnly)
            Exit Sub
        End If
        If RootDevice.ContentDirectory IsNot Nothing Then
            ' The content directory knows its tracks and album art by their whole URL, query included.
            Dim fullURL As String = GetLocationURI.ToString & path.Substring(1)
            Dim track = RootDevice.ContentDirectory.Content.FindByTrackURI(fullURL)
            If track IsNot Nothing Then
                ' Appending "?" gives GetBeforeString a "?" to find even in a path without a
                ' query: "/a/b.flac?x=1" and "/a/b.flac" both give "/a/b.flac".
                Dim ext As String = GetFileExtension(GetBeforeString(path & "?", "?"))
                ' The content type is field 2 of the protocol info, e.g. "http-get:*:audio/flac:*"
                ' gives "audio/flac".
                SendFile(sender, head, track.FullPathAtSever, fullURL, GetProtocolInfo(ext).Split(":"c)(2),
                         track.Transcoding = UPnPContentDirectory.ContentDirectory_type.DirectoryStructure_type.Transcoding_type.ConvertToWAV, track.StartTime, track.DurationTime)
                Exit Sub
            End If
            track = RootDevice.ContentDirectory.Content.FindByPlaylistAlbumArtURI(fullURL)
            If track IsNot Nothing Then
                ' Album art is served as "image/" plus the extension, with jpg given as
                ' image/jpeg; png gives image/png.
                Dim ext As String = GetFileExtension(path).ToLower
                ' The image is looked up from the folder of the track's file. The last three
                ' arguments turn off WAV conversion and set no start time or duration.
                SendFile(sender, head, UPnPContentDirectory.GetPlaylistAlbumPathIfExist(New FileInfo(track.FullPathAtSever).DirectoryName), fullURL,
                         "image/" & If(ext = "jpg", "jpeg", ext), False, 0, 0)
                Exit Sub
            End If
        End If
        SendResponse(sender, "404 Not Found")
    End Sub

    ''' <summary>
    ''' The file, or its WAV conversion, on its own transfer thread; a Range header gives a 206 reply.
    ''' </summary>
    Private Sub SendFile(sender As UPnPUserConnection, head As String, Filepath As String, NetworkID As String, ContentType As String, bTranscodingToWav As Boolean, StartTime As Double, DurationTime As Double)
        ' rangeLast = -1 stands for no end given.
        Dim rangeStart As Long = 0, rangeLast As Long = -1
        Dim rangeLine As String = Split(head, vbCrLf).FirstOrDefault(Function(l) l.ToUpper.StartsWith("RANGE:"))
        If rangeLine IsNot Nothing Then
            ' "Range: bytes=100-199"; an open end, as in "bytes=100-", runs to the end of the file.
            Dim range() As String = GetAfterString(rangeLine, "=").Split("-"c)
            ' Val reads the leading digits and gives 0 for an empty or non-numeric part.
            rangeStart = CLng(Val(range(0)))
            If range(1).Trim <> "" Then rangeLast = CLng(Val(range(1)))
        End If
        ' Any Range header, even "bytes=0-", is passed on as a range request.
        Dim transfer As TCPFiletransferThread = FileTransfer.GetNewThread(sender, ContentType, Filepath, NetworkID, False, rangeLine IsNot Nothing, rangeStart, rangeLast, StartTime, DurationTime)
        ' When GetNewThread gives Nothing, the client gets 503, which SendResponse sends before
        ' closing the connection.
        If transfer Is Nothing Then
            SendResponse(sender, "503 Service Unavailable")
            Exit Sub
        End If
        ' From here the transfer has the connection; SendFile neither replies nor closes it.
        transfer.Start(bTranscodingToWav)
    End Sub

    ''' <summary>
    ''' The SCPD texts are resources chosen by device type and service name. Nothing means the
    ''' device has no such service.
    ''' </summary>
    Private Function GetSCPD(serviceName As String) As String
        If RootDevice.GetDeviceType = UPnPRootDevice.UPnPDeviceType_enum.MediaServer Then
            Select Case serviceName
                Case "ConnectionManager" : Return My.Resources.UPnPMediaServerConnectionManager_SCPD
                Case "ContentDirectory" : Return My.Resources.UPnPMediaServerContentDirectory_SCPD
            End Select
        Else
            Select Case serviceName
                Case "AVTransport" : Return My.Resources.UPnPMediaRendererAVTransport_SCPD
                Case "ConnectionManager" : Return My.Resources.UPnPMediaRendererConnectionManager_SCPD
                Case "RenderingControl" : Return My.Resources.UPnPMediaRendererRenderingControl_SCPD
            End Select
        End If
        Return Nothing
    End Function
#End Region

#Region "SOAP"
    ''' <summary>
    ''' Parses the action, then carries it out or reads state for it, and replies. For actions that
    ''' change the transport, it then publishes the change to subscribers.
    ''' </summary>
    Private Sub ProcessSOAP(sender As UPnPUserConnection, serviceName As String, head As String, body As String)
        Dim parsed As Object = Nothing
        Dim action As UPnPSOAPParser.UPnPAction_Enum = UPnPSOAPParser.Parse(body, parsed)
        Dim result As Object = Nothing
        Dim errorText As String = ""
        ' av is Nothing on the media server, whose EventNotify creates no AVTransport service.
        Dim av As UPnPEventNotifyMessage_AVTransport = If(EventNotify.AVTransport Is Nothing, Nothing, EventNotify.AVTransport.Message)

        Select Case action
            Case UPnPSOAPParser.UPnPAction_Enum.SetAVTransportURI
                av.SetValue(0, CType(parsed, UPnPAVTransportActions.SetAVTransportURI))
            Case UPnPSOAPParser.UPnPAction_Enum.SetNextAVTransportURI
                av.SetValue(0, CType(parsed, UPnPAVTransportActions.SetNextAVTransportURI))
            Case UPnPSOAPParser.UPnPAction_Enum.Play
                ' The error is either the timeout from DoPlayControl or the message the handler
                ' left in UPnPCommon. The transport state is set only when both are empty.
                errorText = DoPlayControl(PlayControlCommand_enum.PLAY, PlayControl_WaitHandle)
                If errorText = "" Then errorText = PlayControl_ErrorMessage
                If errorText = "" Then av.SetValue(0, UPnPAVTransportActions.TransportState_Enum.PLAYING)
            Case UPnPSOAPParser.UPnPAction_Enum.Pause
                errorText = DoPlayControl(PlayControlCommand_enum.PAUSE, PauseControl_WaitHandle)
                If errorText = "" Then errorText = PauseControl_ErrorMessage
                If errorText = "" Then av.SetValue(0, UPnPAVTransportActions.TransportState_Enum.PAUSED_PLAYBACK)
            Case UPnPSOAPParser.UPnPAction_Enum.Stop
                errorText = DoPlayControl(PlayControlCommand_enum.STOP, StopControl_WaitHandle)
                If errorText = "" Then errorText = StopControl_ErrorMessage
                If errorText = "" Then av.SetValue(0, UPnPAVTransportActions.TransportState_Enum.STOPPED)
            Case UPnPSOAPParser.UPnPAction_Enum.GetTransportInfo
                result = New UPnPAVTransportActions.GetTransportInfo(0, av.Currentvalues.TransportState)
            Case UPnPSOAPParser.UPnPAction_Enum.GetPositionInfo
                With av.Currentvalues
                    ' NrTracks is 1 once an AVTransportURI is set and 0 while it is empty.
                    ' Duration and position come from the player.
                    result = New UPnPAVTransportActions.GetPositionInfo(0, If(.AVTransportURI = "", 0, 1), .AVTransportURI, Player.Duration, .AVTransportURIMetaData, Player.CurrentPosition)
                End With
                ' The answer is also written back into the AVTransport state, but this action
                ' sends no NOTIFY.
                av.SetValue(0, CType(result, UPnPAVTransportActions.GetPositionInfo))
            Case UPnPSOAPParser.UPnPAction_Enum.GetMediaInfo
                Dim MediaInfo As New UPnPAVTransportActions.GetMediaInfo(0, Player.Duration, av.Currentvalues.AVTransportURIMetaData)
                With av.Currentvalues
                    MediaInfo.NrTracks = If(.AVTransportURI = "", 0, 1)
                    MediaInfo.CurrentURI = .AVTransportURI
                    MediaInfo.NextURI = .NextAVTransportURI
                    MediaInfo.NextURIMetaData = .NextAVTransportURIMetaData
                    MediaInfo.PlayMedium = "NETWORK"
                End With
                result = MediaInfo
            Case UPnPSOAPParser.UPnPAction_Enum.GetTransportSettings
                result = New UPnPAVTransportActions.GetTransportSettings(0, av.Currentvalues.CurrentPlayMode)
            Case UPnPSOAPParser.UPnPAction_Enum.GetCurrentTransportActions,
                 UPnPSOAPParser.UPnPAction_Enum.GetDeviceCapabilities,
                 UPnPSOAPParser.UPnPAction_Enum.GetCurrentConnectionIDs,
                 UPnPSOAPParser.UPnPAction_Enum.GetCurrentConnectionInfo,
                 UPnPSOAPParser.UPnPAction_Enum.GetSearchCapabilities,
                 UPnPSOAPParser.UPnPAction_Enum.GetSortCapabilities
                ' For these queries, the object that UPnPSOAPParser.Parse gave back is itself the
                ' reply.
                result = parsed
            Case UPnPSOAPParser.UPnPAction_Enum.GetProtocolInfo
                result = New UPnPConnectionManagerActions.ProtocolInfo(RootDevice.GetDeviceType)
            Case UPnPSOAPParser.UPnPAction_Enum.GetVolume
                result = New UPnPRenderingControlActions.GetVolumeResponse
            Case UPnPSOAPParser.UPnPAction_Enum.GetMute
                result = New UPnPRenderingControlActions.GetMuteResponse
            Case UPnPSOAPParser.UPnPAction_Enum.SetVolume, UPnPSOAPParser.UPnPAction_Enum.SetMute
                ' The renderer plays bit-perfect at full level; the request is accepted as is.
            Case UPnPSOAPParser.UPnPAction_Enum.Browse
                ' Browse reports failures through errorText, which then becomes the SOAP error
                ' below.
                result = RootDevice.ContentDirectory.GetBrowseResponse(CType(parsed, UPnPContentDirectoryActions.Browse), errorText)
            Case UPnPSOAPParser.UPnPAction_Enum.GetSystemUpdateID
                result = New UPnPContentDirectoryActions.GetSystemUpdateID With {.Id = EventNotify.ContentDirectory.Message.Currentvalues.SystemUpdateID}
            Case Else
                errorText = "401 Invalid Action"
        End Select

        If errorText <> "" Then
            ' The error code is the leading number of errorText: "501 Action Failed" gives 501,
            ' and "401 Invalid Action" gives 401. A text without a number gives 0, which is sent
            ' as 501.
            Dim code As Integer = CInt(Val(errorText))
            ' The error text is XML-escaped because it goes into the SOAP fault body.
            SendResponse(sender, "500 Internal Server Error", "text/xml; charset=""utf-8""",
                         Encoding.UTF8.GetBytes(UPnPSOAPResponse.MakeSOAPErrorResponse(If(code = 0, 501, code), XmlEscape(errorText))))
            Exit Sub
        End If
        Dim serviceType As String = String.Format("urn:schemas-upnp-org:service:{0}:1", serviceName)
        ' The response element is the action name plus "Response" in the service's namespace, e.g.
        ' PlayResponse in urn:schemas-upnp-org:service:AVTransport:1.
        Dim soapAction As New XElement(XName.Get(action.ToString & "Response", serviceType))
        SendResponse(sender, "200 OK", "text/xml; charset=""utf-8""",
                     Encoding.UTF8.GetBytes(UPnPSOAPResponse.MakeSOAPResponse(soapAction, If(result Is Nothing, Nothing, UPnPSOAPResponse.GetSOAPArgs(result)))))

        Select Case action
            Case UPnPSOAPParser.UPnPAction_Enum.SetAVTransportURI, UPnPSOAPParser.UPnPAction_Enum.SetNextAVTransportURI,
                 UPnPSOAPParser.UPnPAction_Enum.Play, UPnPSOAPParser.UPnPAction_Enum.Pause, UPnPSOAPParser.UPnPAction_Enum.Stop
                ' Change events go out only after the SOAP reply has been sent, and only for
                ' actions that change the transport state or its URIs.
                EventNotify.AVTransport.SendChangeEventNotify(GetHostAddress.ToString)
        End Select
    End Sub

    ''' <summary>
    ''' Returns "" once the handler has set the wait handle, or an error when it did not in time.
    ''' </summary>
    Private Function DoPlayControl(command As PlayControlCommand_enum, WaitHandle As ManualResetEvent) As String
        ' RaiseEvent runs the handlers on this thread before it returns. The wait then blocks the
        ' request's thread until the handler signals or the timeout passes.
        RaiseEvent PlayControl(command)
        If WaitHandle.WaitOne(PlayControlTimeOutmsec) Then Return ""
        Return "501 Action Failed"
    End Function
#End Region

#Region "SUBSCRIBE"
    Private Sub ProcessSubscribe(sender As UPnPUserConnection, serviceName As String, Data As String)
        ' service is an Object, so the Subscribers and SendInitialEventNotify calls below are
        ' late-bound on whichever ServiceEvent it holds.
        Dim service As Object = EventNotify.GetService(serviceName)
        If service Is Nothing Then
            SendResponse(sender, "404 Not Found")
            Exit Sub
        End If
        Dim errorText As String = ""
        Dim subscription As UPnPEventParser.Subscription_type = New UPnPEventParser().Parse(Data, errorText)
        Dim index As Integer = -1
        ' A negative index from Process is answered as a refusal; a parse failure leaves index at
        ' -1.
        If subscription IsNot Nothing Then index = service.Subscribers.Process(subscription)
        If index < 0 Then
            ' A parse error text is sent as the status; without one the answer is 412.
            SendResponse(sender, If(errorText = "", "412 Precondition Failed", errorText))
            Exit Sub
        End If
        If subscription.SubscribeType = UPnPEventParser.SubscribeType_enum.UNSUBSCRIBE Then
            SendRaw(sender, Encoding.UTF8.GetBytes(RootDevice.UNSUBSCRIBEResponse(subscription.UUID)))
        Else
            SendRaw(sender, Encoding.UTF8.GetBytes(RootDevice.SUBSCRIBEResponse(subscription.UUID)))
            ' Only a new subscription gets the initial event, queued after its SUBSCRIBE reply has
            ' carried the SID; a renewal gets only the reply.
            If subscription.SubscribeType = UPnPEventParser.SubscribeType_enum.SUBSCRIBE_INIT Then service.SendInitialEventNotify(index)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Builds a complete HTTP/1.1 reply with Connection: close. For HEAD, Content-Length still
    ''' gives the body's size, but the body is left out.
    ''' </summary>
    Private Sub SendResponse(sender As UPnPUserConnection, Status As String, Optional ContentType As String = Nothing, Optional Body() As Byte = Nothing, Optional HeadOnly As Boolean = False)
        If Body Is Nothing Then Body = New Byte() {}
        Dim head As String = "HTTP/1.1 " & Status & vbCrLf
        ' Format "r" gives the RFC 1123 date that HTTP headers use.
        head &= "Date: " & Now.ToUniversalTime.ToString("r") & vbCrLf
        head &= "Server: Windows-NT/5.1, UPnP/1.0" & vbCrLf
        If ContentType IsNot Nothing Then head &= "Content-Type: " & ContentType & vbCrLf
        head &= "Content-Length: " & Body.Length.ToString & vbCrLf
        head &= "EXT:" & vbCrLf
        head &= "Connection: close" & vbCrLf & vbCrLf
        SendRaw(sender, Encoding.UTF8.GetBytes(head), If(HeadOnly, Nothing, Body))
    End Sub

    ''' <summary>
    ''' Writes the parts in order and closes the connection every time, even after a failed write;
    ''' parts that are Nothing are skipped.
    ''' </summary>
    Private Sub SendRaw(sender As UPnPUserConnection, ParamArray Parts()() As Byte)
        ' The lock keeps two replies on one connection from interleaving.
        SyncLock sender
            Try
                Dim stream As Stream = sender.client.GetStream()
                For Each part In Parts
                    If part IsNot Nothing Then stream.Write(part, 0, part.Length)
                Next
                stream.Flush()
            Catch ex As Exception
                Debug.Print("UPnPHttpServer send error:{0}", ex.Message)
            End Try
            sender.Close()
        End SyncLock
    End Sub
End Class
