Imports NAudio.CoreAudioApi
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Const ProgramVersion As String = "Ver 0.99A(2024.12.12)"
    Private WaveHeader As New WavBasicFormatReader()
    Private FlacHeader As New FlacBasicFormatReader()
    Private DSDHeader As New DSDBaiscFormatReader()
    Public WithEvents AudioPlayer As iAudioPlayer
    Private PlayListFilepath As List(Of String)
    Private ShuffleList As List(Of Integer)
    Public PlayingTrackno As Integer = 0
    Const MaxTrackCount As Integer = 99
    Private WithEvents DrawVolume As DrawMasterVolumeBar
    Private pDevice As MMDevice
    Private Repeat As RepeatEnum = RepeatEnum.RepeatStart
    Private WithEvents networkPlayer As UPnPNetworkPlayer
    Public WithEvents MediaRendererWebServer As UPnPHttpServer
    Private MediaRendererUPnPEvent As UPnPEventNotify
    Private MediaRendererSSDP As UPnPSSDP
    Private WithEvents MediaServerWebServer As UPnPHttpServer
    Private MediaServerRootDevice As UPnPRootDevice
    Private MediaServerUPnPEvent As UPnPEventNotify
    Private MediaServerSSDP As UPnPSSDP
    '************************************************************************************************************************************
#Region "Volume control"
    Private VolumeMouseDownPoint As Point

    ''' <summary>
    ''' The bar shows and sets the master level of the system's default output device.
    ''' </summary>
    Private Sub InitMasterVolume()
        pDevice = New MMDeviceEnumerator().GetDefaultAudioEndpoint(DataFlow.Render, Role.Multimedia)
        DrawVolume = New DrawMasterVolumeBar(Me, PictureBoxVolume)
        DrawVolume.Volume = pDevice.AudioEndpointVolume.MasterVolumeLevelScalar
        ' A level of 0 leaves the new bar's value as it is and raises no ValueChaged.
        DrawVolume_ValueChaged(DrawVolume.Volume)
    End Sub

    Private Sub CloseMasterVolume()
        DrawVolume.Close()
        DrawVolume = Nothing
        pDevice = Nothing
    End Sub

    Private Sub DrawVolume_ValueChaged(Value As Single) Handles DrawVolume.ValueChaged
        pDevice.AudioEndpointVolume.MasterVolumeLevelScalar = Value
        GroupBoxVolumeControl.Text = String.Format("Volume Control ({0}%)", Math.Round(Value * 100))
        ' Draw paints into the box's image only.
        PictureBoxVolume.Refresh()
    End Sub

    Private Sub ButtonVolumeDown_Click(sender As Object, e As EventArgs) Handles ButtonVolumeDown.Click
        DrawVolume.Volume -= DrawVolume.SmallChange
    End Sub

    Private Sub ButtonVolumeUp_Click(sender As Object, e As EventArgs) Handles ButtonVolumeUp.Click
        DrawVolume.Volume += DrawVolume.SmallChange
    End Sub

    ''' <summary>
    ''' A click pages the level towards the clicked point, as a scroll bar does.
    ''' </summary>
    Private Sub PictureBoxVolume_MouseDown(sender As Object, e As MouseEventArgs) Handles PictureBoxVolume.MouseDown
        VolumeMouseDownPoint = e.Location
        If DrawVolume.isVolumeUpPosition(e.X) Then
            DrawVolume.Volume += DrawVolume.LargeChange
        Else
            DrawVolume.Volume -= DrawVolume.LargeChange
        End If
    End Sub

    ''' <summary>
    ''' Opens the master volume window where the bar was clicked. It sets the same device, and the
    ''' bar takes the level it leaves.
    ''' </summary>
    Private Sub PictureBoxVolume_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles PictureBoxVolume.MouseDoubleClick
        Using MasterVolume As New frmMasterVolume
            MasterVolume.StartPosition = FormStartPosition.Manual
            MasterVolume.Location = PictureBoxVolume.PointToScreen(VolumeMouseDownPoint)
            MasterVolume.ShowDialog(Me)
        End Using
        DrawVolume.Volume = pDevice.AudioEndpointVolume.MasterVolumeLevelScalar
    End Sub
#End Region
    '************************************************************************************************************************************
#Region "General Code"
    ''' <summary>
    ''' Holds a single pending job. A command arriving before the next timer tick replaces the job
    ''' queued earlier.
    ''' </summary>
    Private DelayedThreadJobInNextTimerTick As DelayedThreadJobEnum
    Public bForceLoadingCancel As Boolean = False
#End Region

    'Windows Form 設計工具需要
    Private components As System.ComponentModel.IContainer

    Friend WithEvents lblArtistAndAlbum As System.Windows.Forms.Label
    Friend WithEvents lblProgressMessage As System.Windows.Forms.Label
    Friend WithEvents ProgressLoading As System.Windows.Forms.ProgressBar
    Friend WithEvents ButtonPanelCancel As System.Windows.Forms.Button
    Friend WithEvents PanelMessage As System.Windows.Forms.Panel
    Friend WithEvents InternetRadioToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FirebirdDSDTestToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Pattern01010101ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Pattern00110011ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Pattern00001111ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

    Public Sub New()
        ' Under Mono, HttpWebRequest waits on tasks that would resume on the UI thread's context
        ' and hang while the UI thread waits for them; this program's forms do not use it.
        WindowsFormsSynchronizationContext.AutoInstall = False
        Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
        InitializeComponent()
    End Sub

    '************************************************************************************************************************************
#Region "General Code for Control by UPnP"
    ''' <summary>
    ''' Remote commands are not carried out here. The handler only records the job, and the timer
    ''' tick performs it. Each command clears its error message first, so text left by an earlier
    ''' command is not reported.
    ''' </summary>
    Private Sub MyWebServer_PlayControl(command As UPnPHttpServer.PlayControlCommand_enum) Handles MediaRendererWebServer.PlayControl
        Select Case command
            Case UPnPHttpServer.PlayControlCommand_enum.PLAY
                UPnPCommon.PlayControl_ErrorMessage = ""
                ' Reset comes before the job is queued, so this line cannot clear a signal that
                ' the queued job has already set.
                UPnPCommon.PlayControl_WaitHandle.Reset()
                ' Only PLAY starts the timer, and it queues its job without checking the player
                ' state.
                DelayedThreadJobInNextTimerTick = DelayedThreadJobEnum.MediaRenderer_PlayAudio
                tmrCheckPosition.Start()
            Case UPnPHttpServer.PlayControlCommand_enum.STOP
                UPnPCommon.StopControl_ErrorMessage = ""
                ' Stopping when the network player is not running counts as success. The handle is
                ' set at once with an empty message, and no job is queued.
                If Not isNetworkPlayerRunning() Then
                    UPnPCommon.StopControl_WaitHandle.Set()
                Else
                    UPnPCommon.StopControl_WaitHandle.Reset()
                    ' The timer is not started here, so this job runs only on a tick of a timer
                    ' that is already running.
                    DelayedThreadJobInNextTimerTick = DelayedThreadJobEnum.MediaRenderer_StopAudio
                End If
            Case UPnPHttpServer.PlayControlCommand_enum.PAUSE
                UPnPCommon.PauseControl_ErrorMessage = ""
                ' Pause is refused with error 701 when the network player is not running. The
                ' handle is set at once, and no job is queued.
                If Not isNetworkPlayerRunning() Then
                    UPnPCommon.PauseControl_ErrorMessage = "701 Transition not available"
                    UPnPCommon.PauseControl_WaitHandle.Set()
                ElseIf Not AudioPlayer.Playing Then
                    UPnPCommon.PauseControl_ErrorMessage = "701 Transition not available"
                    UPnPCommon.PauseControl_WaitHandle.Set()
                Else
                    ' As with PLAY, the handle stays unsignalled until the queued job sets it.
                    ' Only PLAY starts the timer, though.
                    UPnPCommon.PauseControl_WaitHandle.Reset()
                    DelayedThreadJobInNextTimerTick = DelayedThreadJobEnum.MediaRenderer_PauseAudio
                End If
        End Select
    End Sub

    ''' <summary>
    ''' True while a control point plays through this program's renderer: that track is numbered
    ''' Integer.MaxValue, not a playlist row.
    ''' </summary>
    Private Function isNetworkFilePlaying() As Boolean
        Return networkPlayer IsNot Nothing And PlayingTrackno = Integer.MaxValue
    End Function

    ''' <summary>
    ''' The renderer's track is playing or paused.
    ''' </summary>
    Private Function isNetworkPlayerRunning() As Boolean
        If Not isNetworkFilePlaying() Or AudioPlayer Is Nothing Then Return False
        Return Not AudioPlayer.Stopped
    End Function

    ''' <summary>
    ''' Tells the renderer's AVTransport subscribers about the state change.
    ''' </summary>
    Private Sub sendMediaRendererEventNotify()
        If MediaRendererWebServer Is Nothing Or MediaRendererUPnPEvent Is Nothing Then Exit Sub
        MediaRendererUPnPEvent.AVTransport.SendChangeEventNotify(MediaRendererWebServer.GetHostAddress.ToString)
    End Sub

    ''' <summary>
    ''' Raised on a worker thread: the message is kept for SetError and the timer tick does the rest.
    ''' </summary>
    Private Sub networkPlayer_FatalError(ErrorMsg As String) Handles networkPlayer.FatalError
        UPnPCommon.PlayControl_ErrorMessage = ErrorMsg
        DelayedThreadJobInNextTimerTick = DelayedThreadJobEnum.MediaRenderer_FatalError
    End Sub

    ''' <summary>
    ''' The renderer went on to its next track; the timer tick shows it.
    ''' </summary>
    Private Sub networkPlayer_PreLoadPlayStart() Handles networkPlayer.PreLoadPlayStart
        DelayedThreadJobInNextTimerTick = DelayedThreadJobEnum.MediaRenderer_UpdateSongInfo
    End Sub
#End Region

End Class
