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
End Class
