''' <summary>
''' The renderer side of the program: the renderer's device description, and the local player
''' that plays what a control point sets through UPnPHttpServer.
''' </summary>
Public Class UPnPNetworkPlayer
    Public MyRenderer As UPnPRootDevice
    Public AudioPlayer As iAudioPlayer
    ''' <summary>
    ''' The AVTransport state the renderer publishes; UPnPHttpServer.SetImportantDevice sets it.
    ''' </summary>
    Public AVTransport As UPnPEventNotifyMessage_AVTransport
    Private AlbumArtPicture As PictureBox

    Public Sub New(Player As iAudioPlayer, AlbumArt As PictureBox)
        AudioPlayer = Player
        AlbumArtPicture = AlbumArt
        MyRenderer = New UPnPRootDevice(Nothing)
        With MyRenderer
            .SetAsMediaRenderer()
            .AddIcon(My.Resources.Talviren32x32, "/Talviren32x32.png")
            .AddIcon(My.Resources.Talviren64x64, "/Talviren64x64.png")
        End With
    End Sub

    Public Sub SetAudioPlayer(ByRef Player As iAudioPlayer)
        AudioPlayer = Player
    End Sub

    Public Sub SetLocationURI(LocationURI As Uri)
        MyRenderer.LocationURI = LocationURI
    End Sub

    ''' <summary>
    ''' Seconds into the renderer's track; 0 while stopped or without a player.
    ''' </summary>
    Public Function CurrentPosition() As Double
        If AudioPlayer Is Nothing OrElse AVTransport Is Nothing Then Return 0
        If AVTransport.Currentvalues.TransportState = UPnPAVTransportActions.TransportState_Enum.STOPPED Then Return 0
        Return AudioPlayer.CUrrentPosition
    End Function

    Public Function Duration() As Double
        If AudioPlayer Is Nothing OrElse AVTransport Is Nothing Then Return 0
        If AVTransport.Currentvalues.TransportState = UPnPAVTransportActions.TransportState_Enum.STOPPED Then Return 0
        Return AudioPlayer.Duration
    End Function
    ''' <summary>
    ''' The local player has failed in a way the renderer cannot carry on from; frmMain closes the
    ''' renderer's playback.
    ''' </summary>
    Public Event FatalError(Message As String)
    ''' <summary>
    ''' The renderer has moved on to the next URI that a control point set.
    ''' </summary>
    Public Event PreLoadPlayStart()

    ''' <summary>
    ''' The file type named by the URL's extension, its query left out; WAV when it names none.
    ''' </summary>
    Private Shared Function GetAudioFileType(URI As Uri) As UPnPCommon.AudioFilenameExtension_Enum
        Dim FileType As UPnPCommon.AudioFilenameExtension_Enum = UPnPCommon.AudioFilenameExtension_Enum.WAV
        [Enum].TryParse(mFileString.GetFileExtension(URI.AbsolutePath), True, FileType)
        Return FileType
    End Function

    ''' <summary>
    ''' Plays the URI the control point set, through the local player. A Play while that URI is
    ''' paused resumes it.
    ''' </summary>
    Public Function PlayAudio(ByRef ErrorMessage As String) As Boolean
        Dim sURI As String = AVTransport.Currentvalues.AVTransportURI
        Try
            If AudioPlayer.Paused AndAlso AudioPlayer.GetCurrentPlayingFilename = sURI Then
                AudioPlayer.PauseAudio()
                Return True
            End If
            Dim URI As New Uri(sURI)
            AudioPlayer.Open(URI, GetAudioFileType(URI))
            AudioPlayer.PlayAudio()
        Catch ex As Exception
            ErrorMessage = ex.Message
            Return False
        End Try
        LoadAlbumArt(AVTransport.Currentvalues.AVTransportURIMetaData)
        Return True
    End Function

    Public Sub PauseAudio()
        AudioPlayer.PauseAudio()
    End Sub

    Public Sub StopAudio()
        If AudioPlayer IsNot Nothing Then AudioPlayer.StopAudio()
    End Sub

    ''' <summary>
    ''' Stops the local player only when it plays the renderer's URI, and lets it go.
    ''' </summary>
    Public Sub Close()
        If AudioPlayer IsNot Nothing AndAlso AudioPlayer.GetCurrentPlayingFilename = AVTransport.Currentvalues.AVTransportURI Then AudioPlayer.StopAudio()
        AudioPlayer = Nothing
    End Sub

#Region "Album art"
    Private WithEvents AlbumArtReader As New AsyncImageReader

    ''' <summary>
    ''' Shows the albumArtURI of the DIDL-Lite metadata that came with the URI, if it has one.
    ''' </summary>
    Private Sub LoadAlbumArt(Metadata As String)
        SetAlbumArtNothing()
        If String.IsNullOrEmpty(Metadata) Then Exit Sub
        Dim didl As UPnPDIDL_Lite = UPnPDIDL_Lite.Deserialize(Metadata)
        If didl Is Nothing OrElse didl.ItemList Is Nothing OrElse String.IsNullOrEmpty(didl.ItemList(0).albumArtURI) Then Exit Sub
        AlbumArtReader.LoadImageAsync(New Uri(didl.ItemList(0).albumArtURI), 0)
    End Sub

    Private Sub AlbumArtReader_ReadComplete(image As Image, imageURI As Uri, ListIndex As Integer) Handles AlbumArtReader.ReadComplete
        If AlbumArtPicture Is Nothing OrElse image Is Nothing Then Exit Sub
        AlbumArtPicture.BeginInvoke(Sub() AlbumArtPicture.Image = image)
    End Sub

    Public Sub SetAlbumArtNothing()
        If AlbumArtPicture IsNot Nothing Then AlbumArtPicture.Image = Nothing
    End Sub
#End Region

#Region "Local player events, forwarded by frmMain while it plays the renderer's URI"
    ''' <summary>
    ''' The local player is near the end of its track: the next URI, if a control point set one, is
    ''' preloaded so that it follows without a gap.
    ''' </summary>
    Public Sub AudioPlayer_PreLoadRequest()
        Dim NextURI As Uri = Nothing
        If Uri.TryCreate(AVTransport.Currentvalues.NextAVTransportURI, UriKind.Absolute, NextURI) = False Then Exit Sub
        Try
            AudioPlayer.PreLoad(NextURI, GetAudioFileType(NextURI))
        Catch ex As Exception
            RaiseEvent FatalError(ex.Message)
        End Try
    End Sub

    Public Sub AudioPlayer_PreLoadPlayStart()
        RaiseEvent PreLoadPlayStart()
    End Sub

    ''' <summary>
    ''' The local player has switched to the preloaded URI: it becomes the current one. Any other
    ''' end (no next URI, or one of another PCM format) is left to AudioPlayer_Stopped.
    ''' </summary>
    Public Sub AudioPlayer_SongEnd(NextSongFilename As String)
        If NextSongFilename <> "" AndAlso NextSongFilename = AVTransport.Currentvalues.NextAVTransportURI Then
            MoveToNextURI()
            RaiseEvent PreLoadPlayStart()
        End If
    End Sub

    ''' <summary>
    ''' The local player has stopped at the end of the renderer's track. A next URI that it did not
    ''' switch to (set late, or of another PCM format) plays now, and True is returned; without one
    ''' the transport stops.
    ''' </summary>
    Public Function AudioPlayer_Stopped() As Boolean
        If Uri.TryCreate(AVTransport.Currentvalues.NextAVTransportURI, UriKind.Absolute, Nothing) Then
            MoveToNextURI()
            If PlayAudio("") Then Return True
        End If
        AVTransport.Currentvalues.TransportState = UPnPAVTransportActions.TransportState_Enum.STOPPED
        Return False
    End Function

    Private Sub MoveToNextURI()
        With AVTransport.Currentvalues
            .AVTransportURI = .NextAVTransportURI
            .AVTransportURIMetaData = .NextAVTransportURIMetaData
            .NextAVTransportURI = ""
            .NextAVTransportURIMetaData = ""
        End With
    End Sub
#End Region
End Class
