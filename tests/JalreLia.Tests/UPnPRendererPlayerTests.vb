Imports System.Threading

''' <summary>
''' This program's renderer playing through the local player (with the stand-in sound device), driven
''' by SOAP as a control point does and by the program's own network controller.
''' </summary>
<Collection("UPnP")>
Public Class UPnPRendererPlayerTests
    ''' <summary>
    ''' The renderer as frmMain.StartMediaRenderer starts it, with frmMain's part done at once: the
    ''' play controls are carried out, and the local player's events forwarded.
    ''' </summary>
    Friend Class Renderer
        ''' <summary>
        ''' WithEvents lets Server_PlayControl below receive the commands the HTTP server raises.
        ''' </summary>
        Public WithEvents Server As New UPnPHttpServer
        Public Player As New AudioPlayerDirectSound_Streamming
        ''' <summary>
        ''' Holds MyRenderer and the AVTransport state that the tests read back.
        ''' </summary>
        Public Network As New UPnPNetworkPlayer(Nothing, Nothing)
        ''' <summary>
        ''' Set by Close to end the watcher thread's loop.
        ''' </summary>
        Private Closed As Boolean

        Public Sub New()
            ' The network player is linked to the local player before the server starts. The
            ' location URI is read only after StartServer has run.
            Network.SetAudioPlayer(Player)
            Server.SetImportantDevice(Network.MyRenderer, Network, New UPnPEventNotify(UPnPRootDevice.UPnPDeviceType_enum.MediaRenderer))
            Server.StartServer(0)
            Network.SetLocationURI(Server.GetLocationURI)
            ' The local player's preload requests and song ends go to the network player, as
            ' frmMain wires them.
            AddHandler Player.PreLoadRequest, AddressOf Network.AudioPlayer_PreLoadRequest
            AddHandler Player.SongEnd, AddressOf Network.AudioPlayer_SongEnd
            ' A background thread, so a watcher still sleeping never holds the test process open.
            Call New Thread(AddressOf WatchEndOfTrack) With {.IsBackground = True}.Start()
        End Sub

        ''' <summary>
        ''' frmMain's timer, on a thread of its own so that the pool stays free for the HTTP replies:
        ''' the local player has stopped by itself at the end of the track.
        ''' </summary>
        Private Sub WatchEndOfTrack()
            Do Until Closed
                SyncLock Network
                    ' A nonzero position with a stopped player, while the network side does not
                    ' yet report stopped, means the track ran out by itself. StopAudio then runs,
                    ' as frmMain's UpdateUI does, while the Network lock is held.
                    If Player.CUrrentPosition > 0 AndAlso Player.Stopped AndAlso Not Network.AudioPlayer_Stopped() Then Player.StopAudio()
                End SyncLock
                Thread.Sleep(20)
            Loop
        End Sub

        Private Sub Server_PlayControl(command As UPnPHttpServer.PlayControlCommand_enum) Handles Server.PlayControl
            Select Case command
                Case UPnPHttpServer.PlayControlCommand_enum.PLAY
                    ' Reset before each PLAY, so an earlier message is not reported again.
                    PlayControl_ErrorMessage = ""
                    Network.PlayAudio(PlayControl_ErrorMessage)
                    ' The first test asserts that the player is playing as soon as the SOAP Play
                    ' returns. That relies on the handle being set only after Network.PlayAudio
                    ' has run.
                    PlayControl_WaitHandle.Set()
                Case UPnPHttpServer.PlayControlCommand_enum.PAUSE
                    Network.PauseAudio()
                    PauseControl_WaitHandle.Set()
                Case UPnPHttpServer.PlayControlCommand_enum.STOP
                    Network.StopAudio()
                    StopControl_WaitHandle.Set()
            End Select
        End Sub

        Public Sub Close()
            ' Closed is set first, so the watcher stops checking the player that is closed below.
            Closed = True
            Server.StopServer()
            Player.Closing()
        End Sub
    End Class

    Public Sub New()
        ' Runs before each test, so every test is on loopback.
        UPnPServerTests.UseLoopback()
    End Sub

    ''' <summary>
    ''' CallerLineNumber fills in the caller's line, so a timeout message names the wait that
    ''' failed. The condition is tested once more after the loop, so one that turns true right at
    ''' the deadline still passes.
    ''' </summary>
    Private Shared Sub WaitUntil(condition As Func(Of Boolean), seconds As Integer, <Runtime.CompilerServices.CallerLineNumber> Optional line As Integer = 0)
        Dim sw = Stopwatch.StartNew
        Do Until condition() OrElse sw.Elapsed.TotalSeconds > seconds
            Thread.Sleep(20)
        Loop
        Assert.True(condition(), "timed out at line " & line)
    End Sub

    <Fact>
    Public Sub TheRendererPlaysTheUriAControlPointSetsThroughTheLocalPlayer()
        Dim root As UPnPRootDevice = Nothing
        ' StartMediaServer fills root, whose content is searched for the track URL below.
        Dim server = UPnPServerTests.StartMediaServer(New List(Of PlaylistFormatter.TrackInfo_Type) From {UPnPServerTests.Track(UPnPServerTests.MakeWav("r.wav", 2))}, root)
        Dim r As New Renderer
        Try
            Dim url = root.ContentDirectory.Content.Find("0/1/1I").res.Value
            ' The AVTransport control path of the renderer, resolved against its location URI.
            Dim control As New Uri(r.Server.GetLocationURI, r.Network.MyRenderer.GetServiceURL(UPnPDevice.service.ServiceType_Enum.AVTransport, UPnPDevice.service.URLType_Enum.control))
            Const AVT = "urn:schemas-upnp-org:service:AVTransport:1"
            ' The URL is escaped because it goes into the SOAP XML as text.
            UPnPServerTests.Soap(control, AVT, "SetAVTransportURI", "<InstanceID>0</InstanceID><CurrentURI>" & Security.SecurityElement.Escape(url) & "</CurrentURI><CurrentURIMetaData></CurrentURIMetaData>")
            UPnPServerTests.Soap(control, AVT, "Play", "<InstanceID>0</InstanceID><Speed>1</Speed>")

            Assert.True(r.Player.Playing)
            Assert.Equal(url, r.Player.GetCurrentPlayingFilename)
            Assert.Equal(2.0, r.Player.Duration, 2)
            Assert.Contains("<CurrentTransportState>PLAYING</CurrentTransportState>", UPnPServerTests.Soap(control, AVT, "GetTransportInfo", "<InstanceID>0</InstanceID>"))
            ' Waits for audible progress, so Stop is tested on a track that is really playing.
            WaitUntil(Function() r.Player.CUrrentPosition > 0.5, 5)
            UPnPServerTests.Soap(control, AVT, "Stop", "<InstanceID>0</InstanceID>")
            Assert.True(r.Player.Stopped)
        Finally
            r.Close()
            server.StopServer()
        End Try
    End Sub

    <Fact>
    Public Sub TheControllersSOAPKeepsTheEscapesOfAUri()
        Dim r As New Renderer
        Try
            Dim control As New Uri(r.Server.GetLocationURI, r.Network.MyRenderer.GetServiceURL(UPnPDevice.service.ServiceType_Enum.AVTransport, UPnPDevice.service.URLType_Enum.control))
            Dim request As New UPnPSOAPRequest(control, control)
            ' The %20 escapes must reach the transport state as sent, not decoded to spaces.
            request.SendSetTransportURI(New Uri("http://127.0.0.1:9/a%20b.wav"))
            request.SendSetNextTransportURI(New Uri("http://127.0.0.1:9/c%20d.wav"))
            ' Waits for the second request's value, after which both values are in place.
            WaitUntil(Function() r.Network.AVTransport.Currentvalues.NextAVTransportURI.EndsWith(".wav"), 5)
            Assert.Equal("http://127.0.0.1:9/a%20b.wav", r.Network.AVTransport.Currentvalues.AVTransportURI)
            Assert.Equal("http://127.0.0.1:9/c%20d.wav", r.Network.AVTransport.Currentvalues.NextAVTransportURI)
        Finally
            r.Close()
        End Try
    End Sub

    <Fact>
    Public Sub TheControllerDrivesTheRendererThroughPauseAndTheNextTrack()
        Dim root As UPnPRootDevice = Nothing
        Dim server = UPnPServerTests.StartMediaServer(New List(Of PlaylistFormatter.TrackInfo_Type) From {
            UPnPServerTests.Track(UPnPServerTests.MakeWav("c1.wav", 8)), UPnPServerTests.Track(UPnPServerTests.MakeWav("c2.wav", 1))}, root)
        Dim r As New Renderer
        Dim controller As New AudioPlayerUPnPController
        Dim first = root.ContentDirectory.Content.Find("0/1/1I"), second = root.ContentDirectory.Content.Find("0/1/2I")
        Dim songEnd As String = Nothing
        ' frmMain's part: the next track when the controller asks for it, and the song end.
        AddHandler controller.PreLoadRequest, Sub() controller.PreLoad(second)
        AddHandler controller.SongEnd, Sub(name) songEnd = name
        Try
            Dim renderer As UPnPRootDevice = r.Network.MyRenderer
            controller.SetNetworkDevice(renderer, server.GetLocationURI.ToString)
            controller.Open(first)
            ' controller.Open reaches the renderer over SOAP, hence the wait for the URI to
            ' arrive.
            WaitUntil(Function() r.Network.AVTransport.Currentvalues.AVTransportURI = first.res.Value, 5)
            controller.PlayAudio()
            WaitUntil(Function() controller.Playing, 5)
            Assert.True(r.Player.Playing)

            controller.PauseAudio()
            WaitUntil(Function() controller.Paused, 5)
            Assert.True(r.Player.Paused)
            Dim pausedAt = controller.CUrrentPosition
            controller.PauseAudio()
            WaitUntil(Function() controller.Playing, 5)
            ' More than 1 s past the pause point shows that playback really resumed.
            WaitUntil(Function() controller.CUrrentPosition > pausedAt + 1, 5)
            Assert.Equal(8.0, controller.Duration, 0)

            ' 15 s is enough for the rest of the 8-s first track to end and hand over.
            WaitUntil(Function() songEnd IsNot Nothing, 15)
            Assert.Equal(second.res.Value, songEnd)
            ' The second track must now be current on both the renderer's player and the
            ' controller.
            Assert.Equal(second.res.Value, r.Player.GetCurrentPlayingFilename)
            Assert.Equal(second.res.Value, controller.GetCurrentPlayingFilename)

            controller.StopAudio()
            WaitUntil(Function() r.Player.Stopped, 5)
        Finally
            ' The controller is closed before the renderer and the server it talks to.
            controller.Closing()
            r.Close()
            server.StopServer()
        End Try
    End Sub
End Class
