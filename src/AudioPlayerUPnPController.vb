' Controls a UPnP AVTransport renderer through SOAP calls. SetNetworkDevice builds the request
' object from the renderer's AVTransport and ConnectionManager control URLs, Open sends the track
' URI, and PlayAudio sends Play and starts a polling thread. About every 100 ms plus request time,
' that thread asks for position and transport info, and the SOAPRequest event handlers write the
' answers into shared fields that the thread reads back. After 1 s of playback the thread raises
' PreLoadRequest; the caller answers with PreLoad, which sends SetNextTransportURI. When the
' renderer's current URI matches the preloaded one, SongEnd fires and the next track becomes
' current; repeated communication failures end polling with FatalError.
Imports System.Threading
Imports System.Web 'Must Add Reference

'This class send Play Control Command to Network UPnP Media Player
'use MediaRenderService
'UPnP Openhome PlaylistService, TimeService supported can be control more nice
''' <summary>
''' Drives a UPnP AVTransport renderer over SOAP. A background thread polls the renderer's transport
''' state and position, and asks for the next track early so the renderer can switch to it
''' gaplessly.
''' </summary>
Public Class AudioPlayerUPnPController
    Implements iAudioPlayer

#Region "init, dispose"
    ''' <summary>
    ''' SOAPRequest stays Nothing until SetNetworkDevice runs, so that call must come before Open,
    ''' PlayAudio, PauseAudio, StopAudio or PreLoad.
    ''' </summary>
    Public Sub New()
        Me.ClearInternalVars()
    End Sub

    ''' <summary>
    ''' Track whose res.Value GetCurrentPlayingFilename reports; the polling thread replaces it with
    ''' NextPlayingFilenInfo once the renderer is seen on the next URI.
    ''' </summary>
    Private currentPlayingFileInfo As UPnPDIDL_Lite.ContainerItem = Nothing
    ''' <summary>
    ''' Track sent by PreLoad; its res.Value is the URI the polling thread looks for in the
    ''' renderer's media info, and CancelPreLoad clears it.
    ''' </summary>
    Private NextPlayingFilenInfo As UPnPDIDL_Lite.ContainerItem = Nothing
    Public bPreLoadRequested As Boolean
    ''' <summary>
    ''' Set by CloseThread; the polling thread checks it after each sleep and returns.
    ''' </summary>
    Private FastThreadStop As Boolean
    Private playThread As Thread
    Private UPnPMediaRenderer As UPnPRootDevice
    Private WithEvents SOAPRequest As UPnPSOAPRequest
    ''' <summary>
    ''' Latest media info from MediaInfoEvent; the polling thread sets it back to Nothing after each
    ''' check, so every answer is compared once.
    ''' </summary>
    Private UPnPMediaInfo As UPnPSOAPRequest.UPnPMediaInfo_define
    Private MyHttpServerPrefix As String

    ''' <summary>
    ''' Written by the transport-info handler from renderer answers, and also set directly by
    ''' PlayAudio and StopAudio.
    ''' </summary>
    Private PlayBackState As AudioStateFlags
    Private NetworkPlayerDuration As Double
    Private NetworkPlayerCurrentPosition As Double

    ''' <summary>
    ''' Control paths are resolved relative to the renderer's LocationURI, so relative and absolute
    ''' service URLs both produce a full Uri.
    ''' </summary>
    Public Sub SetNetworkDevice(ByRef UPnPRender As UPnPRootDevice, HttpServerPrefix As String) Implements iAudioPlayer.SetNetworkDevice
        UPnPMediaRenderer = UPnPRender
        Dim MediaRenderServiceControlString = UPnPMediaRenderer.GetServiceURL(UPnPDevice.service.ServiceType_Enum.AVTransport, UPnPDevice.service.URLType_Enum.control)
        Dim ConnectionMGRControlString = UPnPMediaRenderer.GetServiceURL(UPnPDevice.service.ServiceType_Enum.ConnectionManager, UPnPDevice.service.URLType_Enum.control)
        SOAPRequest = New UPnPSOAPRequest(New System.Uri(UPnPMediaRenderer.LocationURI, MediaRenderServiceControlString), New System.Uri(UPnPMediaRenderer.LocationURI, ConnectionMGRControlString))
        MyHttpServerPrefix = HttpServerPrefix
        Me.ClearInternalVars()
    End Sub

    ''' <summary>
    ''' Duration starts at Integer.MaxValue, so RemainTime in the polling loop stays huge and does
    ''' not trigger media-info queries until a real duration is reported.
    ''' </summary>
    Private Sub ClearInternalVars()
        currentPlayingFileInfo = Nothing
        NextPlayingFilenInfo = Nothing
        bPreLoadRequested = False
        PlayBackState = AudioStateFlags.Stopped
        NetworkPlayerDuration = Integer.MaxValue
        NetworkPlayerCurrentPosition = 0.0
    End Sub

    Public Sub Closing() Implements iAudioPlayer.Closing
        StopAudio()
    End Sub

    Public Sub Open(Filename As String, StartTIme As Double, DurationTime As Double) Implements iAudioPlayer.Open
        Throw New NotSupportedException("Not support network file Open function.")
    End Sub

    ''' <summary>
    ''' Only sets the transport URI; playback starts with PlayAudio.
    ''' </summary>
    Public Sub Open(TrackInfo As UPnPDIDL_Lite.ContainerItem) Implements iAudioPlayer.Open
        currentPlayingFileInfo = TrackInfo
        Debug.Print(UPnPDIDL_Lite.Serialize(currentPlayingFileInfo))
        SOAPRequest.SendSetTransportURI(currentPlayingFileInfo)
    End Sub

    ''' <summary>
    ''' Toggles: Running sends Pause, Paused sends Play. PlayBackState is left alone here and
    ''' changes only when the next transport answer arrives.
    ''' </summary>
    Public Sub PauseAudio() Implements iAudioPlayer.PauseAudio
        Select Case PlayBackState
            Case AudioStateFlags.Running
                SOAPRequest.SendPause()
            Case AudioStateFlags.Paused
                SOAPRequest.SendPlay()
            Case Else
                'NONE
        End Select
    End Sub

    ''' <summary>
    ''' TRANSITIONING makes Playing false until the renderer reports PLAYING, and it keeps the
    ''' thread's first wait loop polling.
    ''' </summary>
    Public Sub PlayAudio() Implements iAudioPlayer.PlayAudio
        SOAPRequest.SendPlay()
        PlayBackState = AudioStateFlags.TRANSITIONING
        playThread = New Thread(AddressOf PlayThreadSub)
        playThread.Priority = ThreadPriority.Normal
        playThread.Start()
    End Sub

    ''' <summary>
    ''' Stopped is set before CloseThread so the polling loop can also leave through its state
    ''' check; it is set again afterwards because a transport answer handled during the join would
    ''' overwrite it.
    ''' </summary>
    Public Sub StopAudio() Implements iAudioPlayer.StopAudio
        SOAPRequest.SendStop()
        PlayBackState = AudioStateFlags.Stopped
        Me.ClearInternalVars()
        CloseThread()
        PlayBackState = AudioStateFlags.Stopped
    End Sub

    Public Sub PlayThreadSub()
        Dim ErrCount As Integer = 0
        FastThreadStop = False

        ' Waits for the renderer to leave TRANSITIONING or STOPPED. This is at most 51 polls of
        ' 100 ms, about 5 s, and polling carries on even if it never leaves. CloseThread ends it.
        Thread.Sleep(100)
        Dim i As Integer = 0
        Do
            SOAPRequest.SendGetTransportInfo()
            Thread.Sleep(100)
            If FastThreadStop = True Then Return
            i = i + 1
            If (i > 50) Then Exit Do
        Loop While (State = AudioStateFlags.TRANSITIONING Or State = AudioStateFlags.Stopped)

        Try
            Dim Counter As Integer = 0
            Do
                ' Both requests report back through the event handlers, which update position,
                ' duration and PlayBackState before the checks below read them.
                SOAPRequest.SendGetPostionInfo()
                SOAPRequest.SendGetTransportInfo()

                ' Example: duration 240 and position 238 give 2 s remaining; while the duration is
                ' still Integer.MaxValue the result stays far above 3.
                Dim RemainTime As Double = Duration - NetworkPlayerCurrentPosition
                If bPreLoadRequested = False Then
                    ' The next track is requested once playback has reached 1 s; positions come in
                    ' whole seconds. The flag keeps the request to one per track until the switch is
                    ' seen.
                    If NetworkPlayerCurrentPosition >= 1.0 Then
                        RaiseEvent PreLoadRequest()
                        bPreLoadRequested = True
                        Debug.Print("다음곡 요청")
                    End If
                End If

                ' Media info is only fetched within 3 s of the end or start of a track, the
                ' windows where the renderer may have moved to the next URI.
                If (RemainTime <= 3.0) Or (CUrrentPosition <= 3.0) Then SOAPRequest.SendGetMediaInfo()

                If bPreLoadRequested = True Then
                    If UPnPMediaInfo IsNot Nothing Then
                        'Next file is playing check
                        Dim NextFileIsPlaying As Boolean = False
                        Dim PreLoadUri As String = ""
                        If NextPlayingFilenInfo IsNot Nothing Then
                            PreLoadUri = NextPlayingFilenInfo.res.Value
                            If UPnPMediaInfo.CurrentURI = PreLoadUri Then NextFileIsPlaying = True
                            ' The renderer may return the URI with HTML entities, such as &amp;
                            ' for &, so the decoded form is compared as well as the raw one.
                            If HttpUtility.HtmlDecode(UPnPMediaInfo.CurrentURI) = PreLoadUri Then NextFileIsPlaying = True
                        End If

                        If NextFileIsPlaying = True Then
                            ' Must come before NextPlayingFilenInfo is cleared, because frmMain's
                            ' SongEnd handler checks PreLoadFilename, which reads that field.
                            RaiseSongEndEvent(PreLoadUri)

                            currentPlayingFileInfo = Me.NextPlayingFilenInfo
                            bPreLoadRequested = False
                            NextPlayingFilenInfo = Nothing

                            Debug.Print("다음곡으로 전환됨")
                        End If
                        ' Cleared whether or not it matched, so a stale answer is never compared
                        ' again.
                        UPnPMediaInfo = Nothing
                    End If
                End If

                If FastThreadStop = True Then Return

                'Error Check
                If (CommFailErrorCount > 0) Then
                    ErrCount = ErrCount + 100
                    If ErrCount >= 3000 Then
                        ErrCount = 0
                        CommFailErrorCount = 0
                    ElseIf CommFailErrorCount >= 10 Then
                        RaiseEvent FatalError("Can't Send data to Network Player.")
                        Exit Do
                    End If
                End If

                Thread.Sleep(100)
                Counter = Counter + 1
                ' Ends polling when the renderer reports STOPPED (for example at the last track
                ' with no preload) or when StopAudio sets it.
                If PlayBackState = AudioStateFlags.Stopped Then Exit Do
            Loop
        Catch exAbort As Threading.ThreadAbortException
            ' CloseThread's Abort lands here. Any other exception also ends polling, and is reported
            ' as FatalError.
            Debug.Print("Thread가 About 되어 강제 종료 됨(심각한 오류가 아님)" + exAbort.Message)
        Catch ex As Exception
            RaiseEvent FatalError(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Waits up to 1.5 s for the thread to notice FastThreadStop, then aborts it; the
    ''' ThreadAbortException lands in PlayThreadSub's catch.
    ''' </summary>
    Private Sub CloseThread()
        If playThread IsNot Nothing Then
            FastThreadStop = True
            Debug.Print("JOIN Request")
            If playThread.Join(1500) = False Then
                Try
                    playThread.Abort()
                Catch ex As Exception
                    Debug.Print("오디오 재생 쓰레드 강제 종료시 오류 발생")
                End Try
            End If
            Debug.Print("JOIN Completed")
            playThread = Nothing
        End If
    End Sub


#End Region

#Region "Property"
    ''' <summary>
    ''' Seconds. A set value lasts only until the next position answer overwrites it.
    ''' </summary>
    Public Property CUrrentPosition As Double Implements iAudioPlayer.CUrrentPosition
        Get
            Return NetworkPlayerCurrentPosition
        End Get
        Set(value As Double)
            NetworkPlayerCurrentPosition = value
        End Set
    End Property

    ''' <summary>
    ''' Seconds. It reads Integer.MaxValue until a nonzero duration has been parsed.
    ''' </summary>
    Public ReadOnly Property Duration As Double Implements iAudioPlayer.Duration
        Get
            Return NetworkPlayerDuration
        End Get
    End Property

    Public ReadOnly Property Paused As Boolean Implements iAudioPlayer.Paused
        Get
            Return PlayBackState = AudioStateFlags.Paused
        End Get
    End Property

    Public ReadOnly Property Playing As Boolean Implements iAudioPlayer.Playing
        Get
            Return PlayBackState = AudioStateFlags.Running
        End Get
    End Property

    Public ReadOnly Property Stopped As Boolean Implements iAudioPlayer.Stopped
        Get
            Return PlayBackState = AudioStateFlags.Stopped
        End Get
    End Property

    Public ReadOnly Property State As AudioStateFlags Implements iAudioPlayer.State
        Get
            Return PlayBackState
        End Get
    End Property

    Public ReadOnly Property PlayFileFormattedString() As String Implements iAudioPlayer.PlayFileFormattedString
        Get
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Raised once per failed SOAP request by the handler below; only the polling thread's window
    ''' logic resets it.
    ''' </summary>
    Private CommFailErrorCount As Integer = 0
    Private Sub SOAPRequest_CommFailEvent(WEBRequest As Net.HttpWebRequest) Handles SOAPRequest.CommFailEvent
        CommFailErrorCount += 1
        Debug.Print("SOAP Request Fail: " + CommFailErrorCount.ToString)
        If WEBRequest IsNot Nothing Then Debug.Print(WEBRequest.Address.AbsoluteUri.ToString)
    End Sub

    Private Sub SOAPRequest_MediaInfoEvent(MediaInfo As UPnPSOAPRequest.UPnPMediaInfo_define) Handles SOAPRequest.MediaInfoEvent
        Me.UPnPMediaInfo = MediaInfo

    End Sub

    ''' <summary>
    ''' Converts H:MM:SS into seconds. For example, 0:03:25 gives 0*3600 + 3*60 + 25 = 205. The same
    ''' parser is reused for each string.
    ''' </summary>
    Private Sub SOAPRequest_PositionInfoEvent(Position As String, Duration As String) Handles SOAPRequest.PositionInfoEvent
        ''position string format => 00:00:00
        Dim p As New SimpleParser
        p.AddPattern(SimpleParser.ParserPattern_Enum.Value_digit)
        p.AddPattern(SimpleParser.ParserPattern_Enum.Keyword, ":")
        p.AddPattern(SimpleParser.ParserPattern_Enum.Value_digit)
        p.AddPattern(SimpleParser.ParserPattern_Enum.Keyword, ":")
        p.AddPattern(SimpleParser.ParserPattern_Enum.Value_digit)
        Dim err As String = ""
        ' A renderer with no track playing answers 0:00:00 for both. The position and duration the
        ' track reached are kept, as the local player keeps its own at the end, so that frmMain
        ' sees that the track has ended.
        If p.Parsing(Duration, err) AndAlso p.GetValue(0) + p.GetValue(2) + p.GetValue(4) = 0 Then Exit Sub
        If p.Parsing(Position, err) = True Then
            NetworkPlayerCurrentPosition = ((p.GetValue(0) * 60 * 60) + (p.GetValue(2) * 60) + (p.GetValue(4)))
        End If
        err = ""
        If p.Parsing(Duration, err) = True Then
            NetworkPlayerDuration = ((p.GetValue(0) * 60 * 60) + (p.GetValue(2) * 60) + (p.GetValue(4)))
        End If
    End Sub
    ''' <summary>
    ''' Matched by prefix and case-insensitively against AVTransport states such as STOPPED,
    ''' PAUSED_PLAYBACK, PLAYING and TRANSITIONING; any other value, such as NO_MEDIA_PRESENT,
    ''' leaves PlayBackState unchanged.
    ''' </summary>
    Private Sub SOAPRequest_TransportInfoEvent(State As String, Status As String) Handles SOAPRequest.TransportInfoEvent
        If State.ToUpper.StartsWith("STOP".ToUpper) = True Then
            PlayBackState = AudioStateFlags.Stopped
        ElseIf State.ToUpper.StartsWith("PAUSE".ToUpper) = True Then
            PlayBackState = AudioStateFlags.Paused
        ElseIf State.ToUpper.StartsWith("PLAY".ToUpper) = True Then
            PlayBackState = AudioStateFlags.Running
        ElseIf State.ToUpper.StartsWith("TRANS".ToUpper) = True Then
            PlayBackState = AudioStateFlags.TRANSITIONING
        End If

        ' An ERROR status is only logged, and playback state is still taken from State.
        If Status.ToUpper.StartsWith("ERROR".ToUpper) = True Then
            Debug.Print("******** UPNP Renderer ERROR")
        End If
    End Sub

    ''' <summary>
    ''' Always reports the renderer as reachable, because failures surface through
    ''' CommFailErrorCount instead.
    ''' </summary>
    Public Function NetworkCheckLive() As Boolean Implements iAudioPlayer.NetworkCheckLive
        Return True
    End Function

    Public Sub NetworkSendAlbumnInfo(ImageFilename As String, Artist As String, Title As String, SongTitle As String) Implements iAudioPlayer.NetworkSendAlbumnInfo
        ' Nothing at network player controller
    End Sub

#End Region

#Region "PreLoad"

    Public Event PreLoadPlayStart() Implements iAudioPlayer.PreLoadPlayStart
    Public Event PreLoadRequest() Implements iAudioPlayer.PreLoadRequest
    ''' <summary>
    ''' Always true, since this player preloads through SetNextTransportURI.
    ''' </summary>
    Public ReadOnly Property CanPreLoad() As Boolean Implements iAudioPlayer.CanPreLoad
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Path-based loading is rejected; only the ContainerItem overload is supported.
    ''' </summary>
    Public Sub PreLoad(filename As String, StartTIme As Double, DurationTime As Double) Implements iAudioPlayer.PreLoad
        Throw New NotSupportedException("Not support network file PreLoad function.")
    End Sub

    ''' <summary>
    ''' The stored track's res.Value is what the polling thread matches to detect the switch, so it
    ''' is set before the request goes out.
    ''' </summary>
    Public Sub PreLoad(TrackInfo As UPnPDIDL_Lite.ContainerItem) Implements iAudioPlayer.PreLoad
        ' Send Next Track Info To MediaRendererService
        NextPlayingFilenInfo = TrackInfo
        SOAPRequest.SendSetNextTransportURI(Me.NextPlayingFilenInfo)
    End Sub

    ''' <summary>
    ''' Sends nothing to the renderer; with the field cleared, the polling thread can no longer see
    ''' a switch, because the match needs this field.
    ''' </summary>
    Public Sub CancelPreLoad() Implements iAudioPlayer.CancelPreLoad
        Me.NextPlayingFilenInfo = Nothing
    End Sub

    ''' <summary>
    ''' Empty string when no track is preloaded.
    ''' </summary>
    Public ReadOnly Property PreLoadFilename As String Implements iAudioPlayer.PreLoadFilename
        Get
            If Me.NextPlayingFilenInfo Is Nothing Then Return ""
            Return Me.NextPlayingFilenInfo.res.Value
        End Get
    End Property

    Public Sub RaiseEventThreadSafe(NextSongFilename As String)
        ' The filename comes from the delegate argument, so a CancelPreLoad on another thread
        ' cannot take it away here.
        RaiseEvent SongEnd(NextSongFilename)
    End Sub
    ''' <summary>
    ''' Invoking the delegate is synchronous, so SongEnd handlers run on the calling thread, which
    ''' is the polling thread.
    ''' </summary>
    Private Sub RaiseSongEndEvent(NextSongFilename As String)
        Dim d = New SongEndEventCallback(AddressOf RaiseEventThreadSafe)
        d(NextSongFilename)
    End Sub
    Private Delegate Sub SongEndEventCallback(NextSongFilename As String)


    Public Sub RaiseFatalErrorEventThreadSafe(ErrorMsg As String)
        RaiseEvent FatalError(ErrorMsg)
    End Sub
    Private Sub RaiseFatelErrorEvent(NextSongFilename As String)
        Dim callback = New FatalErrorEventCallback(AddressOf Me.RaiseFatalErrorEventThreadSafe)
        callback(ThreadFatalErrorMessage)
    End Sub
    Private Delegate Sub FatalErrorEventCallback(ErrorMsg As String)

#End Region

#Region " Not Support This VBR Memory Load Functions"

    Private Class PlayFileInfo_type
        Public OrgFilename As String
        Public NetworkID As String
        Public NetworkFile_URI As String
        Public Sub Clear()
            OrgFilename = ""
            NetworkID = ""
            NetworkFile_URI = ""
        End Sub

        Public Sub New(orgFile As String, netID As String, netURI As String)
            OrgFilename = orgFile
            NetworkID = netID
            NetworkFile_URI = netURI
        End Sub
        Public Sub New()
            Me.Clear()
        End Sub
    End Class
    ''' <summary>
    ''' The argument is the preloaded URI that the renderer is now playing.
    ''' </summary>
    Public Event SongEnd(ByVal NextSongFilename As String) Implements iAudioPlayer.SongEnd
    Public Event FatalError(ErrorMsg As String) Implements iAudioPlayer.FatalError
    Private ThreadFatalErrorMessage As String

    Public ReadOnly Property canMemoryPlay As Boolean Implements iAudioPlayer.canMemoryPlay
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property TypeOfPlayer As TypeOfAudioPlayer Implements iAudioPlayer.TypeOfPlayer
        Get
            Return TypeOfAudioPlayer.UPnPNetwork
        End Get
    End Property

    Dim cTimer As New Stopwatch

    ''' <summary>
    ''' Empty string before Open or after StopAudio clears the fields.
    ''' </summary>
    Public ReadOnly Property GetCurrentPlayingFilename As String Implements iAudioPlayer.GetCurrentPlayingFilename
        Get
            If currentPlayingFileInfo Is Nothing Then Return ""
            Return currentPlayingFileInfo.res.Value
        End Get
    End Property

    ''' <summary>
    ''' URI-based opening is rejected; tracks must arrive as ContainerItem via Open(TrackInfo).
    ''' </summary>
    Public Overridable Sub Open(URI As Uri, AudioFileType As UPnPCommon.AudioFilenameExtension_Enum) Implements iAudioPlayer.Open
        Throw New NotSupportedException("Not support network file open function.")
    End Sub

    Public Overridable Sub PreLoad(URI As Uri, AudioFileType As UPnPCommon.AudioFilenameExtension_Enum) Implements iAudioPlayer.PreLoad
        Throw New NotSupportedException("Not support network file preload function.")
    End Sub

#End Region


End Class
