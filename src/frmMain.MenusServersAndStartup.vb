' Runs the main form's menu actions, loading and saving .pls playlists, undo and redo of playlist
' edits, the UPnP media renderer and media server, the album folder scan with its message panel,
' and form startup and shutdown. Each user edit takes a copy of PlayListFilepath before and after
' the change and pushes both copies to UndoRedo. The UndoRedo events restore a whole list by
' clearing the playlist and adding the stored paths again. Form load sets up the controls, reloads
' AutoSave.pls, starts the renderer and server when the configuration enables them, and then
' applies paths given on the command line. Closing the form stops both servers, removes the sound
' driver and writes the playlist back to AutoSave.pls. After a playlist file loads, and when the
' server starts, the media server's content directory is rebuilt from the current rows.
Imports JalreLia.PlaylistFormatter.UPnP
Imports System.Threading
Imports System.IO
Partial Public Class frmMain
    Inherits Form

#Region " Playlist and UPNP edits  "
    ''' <summary>
    ''' Shows an open dialog that starts at the remembered folder and file name, then replaces the
    ''' playlist with the entries of the chosen .pls. If the dialog is cancelled, FileName stays
    ''' empty and nothing changes.
    ''' </summary>
    Private Sub OpenPlaylistFile()
        ' .pls 등의 read 
        Dim ofd As New OpenFileDialog()
        Dim sFullfilename As String

        With ofd
            .Title = "Open Playlist File Dialog"
            .InitialDirectory = My.Settings.InitialPlaylistDirectory
            If Not String.IsNullOrEmpty(My.Settings.LastestPlaylistFilename) Then
                .FileName = My.Settings.LastestPlaylistFilename
            Else
                .FileName = ""
            End If
            .Filter = "pls|*.pls"
            .FilterIndex = 1
            .RestoreDirectory = True
        End With

        sFullfilename = ""
        If ofd.ShowDialog() = DialogResult.OK Then
            sFullfilename = ofd.FileName
        End If

        If sFullfilename = "" Then Exit Sub

        ' This copy is taken before clearing and becomes the undo side of the FileLoad item. Undo
        ' therefore brings back these rows even when the playlist was left empty.
        Dim OldPlaylist = PlayListFilepath.ToList
        ClearPlaylist()

        ' When OpenPlayList returns Nothing, the remembered folder and name stay as they were and
        ' the playlist stays cleared.
        Dim PlaybackList As List(Of String) = OpenPlayList(sFullfilename)
        If PlaybackList IsNot Nothing Then
            ClearPlaylist()
            ' The folder and name are stored only after a successful read, so the next open and
            ' save dialogs start at this file.
            My.Settings.InitialPlaylistDirectory = IO.Path.GetDirectoryName(sFullfilename)
            My.Settings.LastestPlaylistFilename = IO.Path.GetFileName(sFullfilename)

            AddPlayListWithFileList(PlaybackList)
            ' Publishes the new rows through the media server. This call returns at once while the
            ' server is stopped.
            CreateContentDirectoryFromPlaylist(PlayListFilepath)
        End If

        Dim newPlaylist = PlayListFilepath.ToList
        ' The undo item is recorded whether or not the read succeeded.
        UndoRedo.AddItem(New UndoRedoItemDefine(UndoRedoItemDefine.EdittypeDefine.FileLoad, OldPlaylist, newPlaylist))  '<= 어차피 먼저 것과 이후것으로 하므로 이름 무시
    End Sub

    ''' <summary>
    ''' The help label is visible only while the playlist has no rows.
    ''' </summary>
    Private Sub ShowLableDragDripHelp()
        If PlayListFilepath.Count = 0 Then
            LabelDragDropHelp.Visible = True
        Else
            LabelDragDropHelp.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Writes the current rows to a chosen .pls file. The remembered folder and name change only
    ''' when SavePlayList returns True.
    ''' </summary>
    Private Sub SavePlaylistFile()
        ' .pls 파일에 현재 목록 대로 저장함
        Dim sdf As New SaveFileDialog()
        Dim sFullfilename As String

        With sdf
            .Title = "Save Playlist File Dialog"
            .InitialDirectory = My.Settings.InitialPlaylistDirectory

            If Not String.IsNullOrEmpty(My.Settings.LastestPlaylistFilename) Then
                .FileName = My.Settings.LastestPlaylistFilename
            Else
                .FileName = ""
            End If
            .Filter = "pls|*.pls"
            .FilterIndex = 1
            .RestoreDirectory = True
        End With

        sFullfilename = ""
        If sdf.ShowDialog() = DialogResult.OK Then
            sFullfilename = sdf.FileName
        End If
        If sFullfilename = "" Then Exit Sub

        If SavePlayList(sFullfilename) Then
            My.Settings.InitialPlaylistDirectory = IO.Path.GetDirectoryName(sFullfilename)
            My.Settings.LastestPlaylistFilename = IO.Path.GetFileName(sFullfilename)
        Else
            'not handling
        End If
    End Sub

    ''' <summary>
    ''' After OK in the setup dialog, playback stops if either the DSD playback method or the sound
    ''' output changed. Only a change of sound output also removes the current driver and refreshes
    ''' the displayed driver name.
    ''' </summary>
    Private Sub SetupToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SetupToolStripMenuItem.Click
        Dim DialogRtn = DialogSetupConfig.ShowDialog()
        If DialogRtn = DialogResult.OK Then
            If DialogSetupConfig.isDSDPlaybackMethodChanged Or DialogSetupConfig.isSoundOutputChanged Then
                StopAudio()
                If DialogSetupConfig.isSoundOutputChanged Then
                    RemoveSoundDriver()
                    DisplaySoundDriverName()
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Writes a WAV file next to the DSD file, with the same name and a .wav extension, as 88.2 kHz
    ''' 24-bit stereo. The PCM comes from DOP2PCMStream one buffer at a time.
    ''' </summary>
    Private Sub ConvertDSDtoWAVFile(ByVal DSDfilename As Object)
        Dim sWAVfilename As String = Path.ChangeExtension(DSDfilename, ".wav")
        Dim WavOut As New WavWriter(sWAVfilename)
        Dim PcmSource As New DOP2PCMStream(DSDfilename)
        Dim reads As Integer

        ' Both files are closed even when the conversion fails.
        Try
            WavOut.WriteHeader(88200, 24, 2)

            ' 60000 divides evenly by the 6 bytes of one 24-bit stereo frame, so a full buffer
            ' holds 10000 frames.
            Dim buffer = New Byte(60000 - 1) {}
            Do
                ' The loop ends when Read returns 0. Only the bytes actually read are written, so
                ' a short last chunk adds no padding.
                reads = PcmSource.Read(buffer, 0, buffer.Count)
                If reads > 0 Then
                    WavOut.WriteIntBytesArray(buffer, reads)
                End If
                ' DoEvents lets the form keep painting and handling input while the conversion
                ' runs on the UI thread.
                Application.DoEvents()
                Debug.Print("변환 위치: {0}/{1}", PcmSource.Position, PcmSource.Length)
            Loop While reads > 0
        Finally
            PcmSource.Dispose()
            WavOut.Dispose()
        End Try
    End Sub

    Private Sub NewToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NewPlaylistToolStripMenuItem.Click
        ClearPlaylistbyHumanAction()
    End Sub

    Private Sub AddFilesToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AddFilesToolStripMenuItem.Click
        AddAudioFile()
    End Sub

    Private Sub OpenPlaylistToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OpenPlaylistToolStripMenuItem.Click
        OpenPlaylistFile()
    End Sub
    Private Sub SavePlaylistToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SavePlaylistToolStripMenuItem.Click
        SavePlaylistFile()
    End Sub
#End Region

#Region "UPnP Media Renderer Start stop"
    ''' <summary>
    ''' Starts the renderer in this order: network check, HTTP server, a network player tied to
    ''' AudioPlayer and the album picture box, event notifier, server port, location URI, then SSDP.
    ''' If the server cannot start or SSDP cannot be created, an error is shown and the form closes.
    ''' </summary>
    Public Sub StartMediaRenderer()
        If System.Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable = False Then
            Dim sNetworkNotReady = rm.GetString("UPnP.Server.NetworkNotReady")
            SetError(sNetworkNotReady, "Network Not Ready")
            Exit Sub
        End If

        '1. 웹 서버 시작. 이건 무조건 시작한다.
        MediaRendererWebServer = New UPnPHttpServer
        Dim ServerPort As UInt32

        '2. 프로토콜 계통 시작.
        If networkPlayer Is Nothing = True Then
            networkPlayer = New UPnPNetworkPlayer(Nothing, picAlbumnImage)
            networkPlayer.SetAudioPlayer(AudioPlayer)
        Else
            ' The player is rebuilt on every start, so a renderer that is already running gets a
            ' new player instance.
            SyncLock networkPlayer
                networkPlayer = New UPnPNetworkPlayer(Nothing, picAlbumnImage)
                networkPlayer.SetAudioPlayer(AudioPlayer)
            End SyncLock
        End If
        MediaRendererUPnPEvent = New UPnPEventNotify(UPnPRootDevice.UPnPDeviceType_enum.MediaRenderer)
        MediaRendererWebServer.SetImportantDevice(networkPlayer.MyRenderer, networkPlayer, MediaRendererUPnPEvent)

        Try
            ' StartServer returns the port it actually bound, which can differ from the configured
            ' one.
            ServerPort = MediaRendererWebServer.StartServer(cConfig.Values.MediaRender_Port)
        Catch ex As Exception
            Dim sCantStartProgram = rm.GetString("UPnP.Can'tStartProgram")
            SetError(sCantStartProgram, "Error", ex.Message)
            Me.Close()
            Exit Sub
        End Try
        Debug.Print(MediaRendererWebServer.GetLocationURI.ToString & " 서버 시작됨")
        ' A different port is written back and saved, so the next start asks for that same port.
        If cConfig.Values.MediaRender_Port <> ServerPort Then
            Debug.Print("웹 서버의 포트 번호가 새롭게 할당되었습니다.")
            cConfig.Values.MediaRender_Port = ServerPort
            cConfig.Save()
        End If

        '3. Location 설정
        networkPlayer.SetLocationURI(MediaRendererWebServer.GetLocationURI)

        '4.SSDP 루트 설정
        Try
            ' An existing SSDP instance is kept. StopMediaRenderer sets it to Nothing, so a
            ' restart creates a new one.
            If MediaRendererSSDP Is Nothing = True Then
                MediaRendererSSDP = New UPnPSSDP(networkPlayer.MyRenderer)
            End If
        Catch ex As Exception
            Dim sCantStartProgram = rm.GetString("UPnP.Can'tStartProgram")
            SetError(sCantStartProgram, "Error", ex.Message)
            Me.Close()
            Exit Sub
        End Try

        ' If no audio player exists yet, the configured output is opened here. A failure is only
        ' logged, and the renderer stays up.
        If AudioPlayer Is Nothing = True Then
            If ChangeSoundDriver(cConfig.Values.SoundOutput) = False Then Debug.Print("StartMediaRenderer() 루틴에서 사운드 장치 초기화 실패")
        End If

        Debug.Print("Media Renderer의 UUID: " & MediaRendererWebServer.RootDevice.UUID.ToString)
    End Sub

    ''' <summary>
    ''' Stops the HTTP server, closes the SSDP socket and closes the network player. Each field is
    ''' set to Nothing, so a repeated call does nothing and the next start builds new objects.
    ''' </summary>
    Public Sub StopMediaRenderer()
        If AudioPlayer Is Nothing = False Then
            Dim CurrentFilename = AudioPlayer.GetCurrentPlayingFilename
            If CurrentFilename Is Nothing = False AndAlso CurrentFilename.StartsWith("http://") = True Then
                StopAudio()
            End If
        End If
        If MediaRendererWebServer Is Nothing = False Then
            MediaRendererWebServer.StopServer()
            MediaRendererWebServer = Nothing
        End If

        System.Threading.Thread.Sleep(100)

        If MediaRendererSSDP Is Nothing = False Then
            MediaRendererSSDP.CloseSocket()
            MediaRendererSSDP = Nothing
        End If
        If networkPlayer Is Nothing = False Then
            SyncLock networkPlayer
                networkPlayer.Close()
                networkPlayer = Nothing
            End SyncLock
        End If
    End Sub
#End Region

#Region "UPnP start stop"
    ''' <summary>
    ''' Starts the media server with the same network check and port handling as the renderer. It
    ''' then builds a root device for that location, adds two icons, creates the event notifier and
    ''' SSDP, and publishes the current playlist.
    ''' </summary>
    Public Sub StartMediaServer()
        If System.Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable = False Then
            Dim sNetworkNotReady = rm.GetString("UPnP.Server.NetworkNotReady")
            SetError(sNetworkNotReady, "Network Not Ready")
            Exit Sub
        End If

        '1. 웹 서버 시작. 이건 무조건 시작한다. 
        MediaServerWebServer = New UPnPHttpServer

        Dim ServerPort As UInt32
        Try
            ServerPort = MediaServerWebServer.StartServer(cConfig.Values.MediaServer_Port)
        Catch ex As Exception
            Dim sCantStartProgram = rm.GetString("UPnP.Can'tStartProgram")
            SetError(sCantStartProgram, "Error", ex.Message)
            Me.Close()
            Exit Sub
        End Try
        Debug.Print(MediaServerWebServer.GetLocationURI.ToString & " 서버 시작됨")
        If cConfig.Values.MediaServer_Port <> ServerPort Then
            Debug.Print("웹 서버의 포트 번호가 새롭게 할당되었습니다.")
            cConfig.Values.MediaServer_Port = ServerPort
            cConfig.Save()
        End If

        ' The root device takes the server's location URI, so it must be built after StartServer
        ' has succeeded.
        MediaServerRootDevice = New UPnPRootDevice(MediaServerWebServer.GetLocationURI)

        With MediaServerRootDevice
            .SetAsMediaServer()

            .AddIcon(My.Resources.Talviren32x32, "/Talviren32x32.png")
            .AddIcon(My.Resources.Talviren64x64, "/Talviren64x64.png")
        End With
        MediaServerUPnPEvent = New UPnPEventNotify(UPnPRootDevice.UPnPDeviceType_enum.MediaServer)
        ' The player slot gets Nothing, because the server side has no network player.
        MediaServerWebServer.SetImportantDevice(MediaServerRootDevice, Nothing, MediaServerUPnPEvent)

        If MediaServerSSDP Is Nothing = True Then
            MediaServerSSDP = New UPnPSSDP(MediaServerRootDevice)
        End If


        ' Rows already in the playlist are published at once, so clients that browse see them
        ' without another edit.
        CreateContentDirectoryFromPlaylist(PlayListFilepath)

        Debug.Print("Media Server의 UUID: " & MediaServerWebServer.RootDevice.UUID.ToString)
    End Sub

    ''' <summary>
    ''' Only the HTTP server and SSDP are released here. The root device and event notifier fields
    ''' keep their objects until the next start replaces them.
    ''' </summary>
    Public Sub StopMediaServer()
        If MediaServerWebServer Is Nothing = False Then
            MediaServerWebServer.StopServer()
            MediaServerWebServer = Nothing
        End If

        System.Threading.Thread.Sleep(100)

        If MediaServerSSDP Is Nothing = False Then
            MediaServerSSDP.CloseSocket()
            MediaServerSSDP = Nothing
        End If
    End Sub
#End Region

#Region "MediaServer를 위한 CreateContentDirectory"
    ''' <summary>
    ''' Decodes each playlist path into a TrackInfo_Type and rebuilds the playlist container from
    ''' them. It then sends the container update IDs as a change event to subscribers. Nothing
    ''' happens while the media server is stopped.
    ''' </summary>
    Private Sub CreateContentDirectoryFromPlaylist(sPlaylist As List(Of String))
        If MediaServerWebServer Is Nothing = True Then Exit Sub
        Dim TrackInfoList As New List(Of TrackInfo_Type)
        For i = 0 To sPlaylist.Count - 1
            TrackInfoList.Add(Decode(sPlaylist(i)))
        Next

        MediaServerRootDevice.ContentDirectory.CreatePlaylistContainerAndItems(MediaServerWebServer.GetLocationURI, TrackInfoList)

        Dim sUpdateIDs = MediaServerRootDevice.ContentDirectory.GetPlaylistContainerUpdateIDs

        ' The update IDs are stored in the event variable before the notify is sent, so the notify
        ' carries the new value.
        MediaServerUPnPEvent.ContentDirectory.Message.SetValue(sUpdateIDs)

        MediaServerUPnPEvent.ContentDirectory.SendChangeEventNotify(MediaServerWebServer.GetHostAddress.ToString)
    End Sub

    ''' <summary>
    ''' The media server's item of a playlist row, found by its track URL; Nothing while the server
    ''' is stopped or the row is not published.
    ''' </summary>
    Private Function GetContentDirectoryTrackInfo(TrackNo As Integer) As UPnPDIDL_Lite.ContainerItem
        ' TrackNo must be a valid index into PlayListFilepath, because the List indexer throws for
        ' any other value.
        If MediaServerWebServer Is Nothing Then Return Nothing
        ' The URL is rebuilt from the decoded path in the way the content directory builds it. A
        ' match by FindByTrackURI therefore means this row is published.
        Dim TrackURI As String = MediaServerRootDevice.ContentDirectory.GetPlaylistTrackURIfromPlaylistItem(MediaServerWebServer.GetLocationURI, Decode(PlayListFilepath(TrackNo)))
        Dim Item = MediaServerRootDevice.ContentDirectory.Content.FindByTrackURI(TrackURI)
        If Item Is Nothing Then Return Nothing
        Return Item.Container
    End Function
#End Region

#Region "Albumn info"
    Public WithEvents AlbumInfo As AlbumnInfo
    Public WithEvents CacheManager As AlbumnCacheManager
    Private Sub ClearAlbumnInfo()
        Me.AlbumInfo.Clear()
    End Sub
    ''' <summary>
    ''' Creates a new album info and cache manager before the scan, so albums from an earlier scan
    ''' are not kept.
    ''' </summary>
    Private Sub LoadAlbum()
        AlbumInfo = New AlbumnInfo
        CacheManager = New AlbumnCacheManager
        OpenAlbumInfo("C:\Data\Test Music", "")
    End Sub

#Region "Panel Message"
    ''' <summary>
    ''' Shows the message panel in front of the form. It also clears the cancel flag, resets the
    ''' progress bar to 0 and sets the message text.
    ''' </summary>
    Public Sub ShowPanel(Message As String, bProgressVisible As Boolean, Optional bEnableCancel As Boolean = False)
        Me.PanelMessage.Visible = False
        Me.PanelMessage.BringToFront()
        ' Example: on an 800×600 form with a 400×100 panel, x = 400 − 200 = 200 and y = 300 − 100
        ' = 200. The panel's bottom edge therefore sits at the form's vertical middle.
        Me.PanelMessage.Location = New Point(Me.Width \ 2 - Me.PanelMessage.Width \ 2, (Me.Height \ 2) - Me.PanelMessage.Height)

        Me.lblProgressMessage.Visible = True

        If bEnableCancel = True Then
            Me.ButtonPanelCancel.Enabled = bEnableCancel
            ' Every call clears bForceLoadingCancel. In this code, only the Cancel button handler
            ' sets it to True.
            bForceLoadingCancel = False
            Me.ButtonPanelCancel.Text = mCommon.rm.GetString("Common.Cancel")
        Else
            Me.ButtonPanelCancel.Enabled = bEnableCancel
            bForceLoadingCancel = False
            Me.ButtonPanelCancel.Text = mCommon.rm.GetString("Common.Cancel")
        End If

        Me.ProgressLoading.Visible = bProgressVisible
        Me.SetPanelProgressiveValue(0)
        Me.SetPanelMessage(Message)

        PanelMessage.Visible = True
        RefreshPanel()
    End Sub

    Public Sub HidePanel()
        PanelMessage.Visible = False
    End Sub

    Public Sub RefreshPanel()
        PanelMessage.Refresh()
    End Sub
    Public Sub SetPanelMessage(Message As String)
        Me.lblProgressMessage.Text = Message
    End Sub
    ''' <summary>
    ''' A value outside the progress bar's Minimum..Maximum range makes ProgressBar.Value throw
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Public Sub SetPanelProgressiveValue(value As Long)
        Me.ProgressLoading.Value = value
    End Sub

    Private Sub ButtonPanelCancel_Click(sender As System.Object, e As System.EventArgs) Handles ButtonPanelCancel.Click
        bForceLoadingCancel = True
    End Sub

#End Region

    Private Function WaitDriveReady(Path As String, TimeOutInSec As Integer) As Boolean
        'template
        Return False
    End Function


    ''' <summary>
    ''' Scans the music folders into AlbumInfo, showing a progress panel that can be cancelled, and
    ''' then sorts the albums by artist. If the primary folder is blank, missing or unreadable, the
    ''' album info is cleared, or an access error is shown, and the scan does not run.
    ''' </summary>
    Public Sub OpenAlbumInfo(PrimaryMusicFolder As String, SecondaryMusicFolder As String)
        Dim sw As New Stopwatch

        sw.Reset()
        sw.Start()

        Dim FolderError As Boolean = False


        ' A Static local keeps its value between calls. The drive wait is therefore tried only on
        ' the first call that finds the folder missing.
        Static bFirst As Boolean = True
        Dim FolderOK As Boolean
        ' Any exception here counts as a folder error, which skips the drive wait.
        Try
            FolderOK = Directory.Exists(PrimaryMusicFolder)
        Catch ex As Exception
            FolderError = True
        End Try

        If FolderOK = True Then
            ' A folder that exists but fails the access check shows an error and stops before any
            ' album data is cleared.
            If Me.AlbumInfo.GetFolderAccessRight(PrimaryMusicFolder) = False Then
                Dim sDenyMediaFolder = String.Format(rm.GetString("frmAlbumnView.No Read & Write Access Right on {0} folder"), PrimaryMusicFolder)
                SetError(sDenyMediaFolder, "Folder Access Right Error")
                Exit Sub
            End If
        End If

        ' A blank or whitespace-only path is treated as an error, even if Directory.Exists
        ' returned True.
        If PrimaryMusicFolder.Trim = "" Then FolderError = True
        If FolderOK = False Or FolderError = True Then
            ' Stale albums are cleared before the early exit, so no albums from an earlier folder
            ' stay on screen.
            ClearAlbumnInfo()
            System.Windows.Forms.Application.DoEvents()

            If FolderError = False Then
                If bFirst = True Then
                    FolderOK = WaitDriveReady(PrimaryMusicFolder, 40)
                End If
            End If
            bFirst = False

            If FolderOK = False Then
                Exit Sub
            End If
        End If
        bFirst = False

        GC.Collect()

        ShowPanel(rm.GetString("AlbumnView.ScanDisk"), True, True)
        Me.lblProgressMessage.Text = rm.GetString("AlbumnView.ScanDisk")

        Me.ProgressLoading.Value = 0
        PanelMessage.Update()

        Dim iMainAlbumArtIndex As Integer = 0

        ' The progress bar is passed in, so the scan can move it while the panel is shown.
        Me.AlbumInfo.MusicFolderScanRead(PrimaryMusicFolder, SecondaryMusicFolder, Me.ProgressLoading, False, Nothing, iMainAlbumArtIndex, True)

        Me.HidePanel()


        ' Sorting happens after the panel is hidden and covers all the albums found.
        AlbumnInfo.AlbumnInfoList.Sort(AddressOf AlbumnInfo.CompareByArtist)

        Dim IsFilteredIndex As New List(Of Integer)
        Dim iAlbumnTotal As Integer

        For iAlbumnTotal = 0 To AlbumnInfo.AlbumnCount - 1
            IsFilteredIndex.Add(iAlbumnTotal)
        Next

    End Sub
#End Region

#Region "파일을 끌어다 놓아 추가하기 및 .pls 읽기와 쓰기 관련"

    ''' <summary>
    ''' ClearUndoRedo assigns a new instance, and WithEvents moves the handlers below to that new
    ''' instance. All history is lost at that point.
    ''' </summary>
    Private WithEvents UndoRedo As UndoRedoClass(Of UndoRedoItemDefine)
    Private Sub ClearUndoRedo()
        UndoRedo = New UndoRedoClass(Of UndoRedoItemDefine)
    End Sub
    ''' <summary>
    ''' Every listed edit type restores the whole UndoPathList by clearing the playlist and adding
    ''' those paths again. Any other type only refreshes the help label.
    ''' </summary>
    Private Sub UndoRedo_UndoHappened(e As UndoRedoItemDefine) Handles UndoRedo.UndoHappened
        Debug.Print("UNDO acted")

        Select Case e.EditType
            Case UndoRedoItemDefine.EdittypeDefine.Add
                GoTo Task_Situation01
            Case UndoRedoItemDefine.EdittypeDefine.Remove
                GoTo Task_Situation01
            Case UndoRedoItemDefine.EdittypeDefine.Move
                GoTo Task_Situation01
            Case UndoRedoItemDefine.EdittypeDefine.MoveUp
                GoTo Task_Situation01
            Case UndoRedoItemDefine.EdittypeDefine.MoveDown
                GoTo Task_Situation01
            Case UndoRedoItemDefine.EdittypeDefine.FileLoad
                GoTo Task_Situation01
            Case UndoRedoItemDefine.EdittypeDefine.RemoveAll
                GoTo Task_Situation01
            Case Else
                'nothing
        End Select
        GoTo Task_Skip
Task_Situation01:
        ClearPlaylist()
        AddPlayListWithFileList(e.UndoPathList.ToList)
Task_Skip:
        ShowLableDragDripHelp()
    End Sub
    ''' <summary>
    ''' Most edit types reload RedoPathList. RemoveAll only clears the playlist.
    ''' </summary>
    Private Sub UndoRedo_RedoHappened(e As UndoRedoItemDefine) Handles UndoRedo.RedoHappened
        Debug.Print("REDO acted")
        Select Case e.EditType
            Case UndoRedoItemDefine.EdittypeDefine.Add
                GoTo Task_Situation01
            Case UndoRedoItemDefine.EdittypeDefine.Remove
                GoTo Task_Situation01
            Case UndoRedoItemDefine.EdittypeDefine.Move
                GoTo Task_Situation01
            Case UndoRedoItemDefine.EdittypeDefine.MoveUp
                GoTo Task_Situation01
            Case UndoRedoItemDefine.EdittypeDefine.MoveDown
                GoTo Task_Situation01
            Case UndoRedoItemDefine.EdittypeDefine.FileLoad
                GoTo Task_Situation01
            Case UndoRedoItemDefine.EdittypeDefine.RemoveAll
                GoTo Task_Situation02
            Case Else
                'nothing
        End Select
        GoTo Task_Skip
Task_Situation01:
        ClearPlaylist()
        AddPlayListWithFileList(e.RedoPathList.ToList)
        GoTo Task_Skip
' A RemoveAll item's redo list was copied right after the playlist was cleared, so clearing gives
' the same result.
Task_Situation02:
        ClearPlaylist()
Task_Skip:
        ShowLableDragDripHelp()
    End Sub

    Private Sub UndoToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles UndoToolStripMenuItem.Click
        UndoRedo.Undo()
    End Sub

    Private Sub RedoToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles RedoToolStripMenuItem.Click
        UndoRedo.Redo()
    End Sub

    ''' <summary>
    ''' The enabled state is set from CanUndo and CanRedo each time the Playlist menu is clicked, so
    ''' the items match the current history.
    ''' </summary>
    Private Sub PlaylistToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles PlaylistToolStripMenuItem.Click
        UndoToolStripMenuItem.Enabled = UndoRedo.CanUndo
        RedoToolStripMenuItem.Enabled = UndoRedo.CanRedo
    End Sub

    Private Sub ClearPlaylistbyHumanAction()
        ' An empty playlist produces no RemoveAll item, so Undo never has a no-op clear to step
        ' through.
        If PlayListFilepath.Count = 0 Then Exit Sub
        Dim OldPlaylist = PlayListFilepath.ToList
        ClearPlaylist()
        Dim NewPlaylist = PlayListFilepath.ToList
        UndoRedo.AddItem(New UndoRedoItemDefine(UndoRedoItemDefine.EdittypeDefine.RemoveAll, OldPlaylist, NewPlaylist))
    End Sub
    ''' <summary>
    ''' An item is recorded even if ItemDelete removed nothing; its old and new lists are then
    ''' equal.
    ''' </summary>
    Private Sub ItemDeletebyHumanAction()
        Dim OldPlaylist = PlayListFilepath.ToList
        ItemDelete()
        Dim NewPlaylist = PlayListFilepath.ToList
        UndoRedo.AddItem(New UndoRedoItemDefine(UndoRedoItemDefine.EdittypeDefine.Remove, OldPlaylist, NewPlaylist))
    End Sub

    ''' <summary>
    ''' ToList returns a new list, so later edits to PlayListFilepath do not change the copy.
    ''' </summary>
    Private Function copyPlaylist() As List(Of String)
        Return PlayListFilepath.ToList
    End Function

    ''' <summary>
    ''' The playlist saved at the last exit.
    ''' </summary>
    Private Sub LoadDefaultPlaylist()
        ' FormClosing writes this file. When OpenPlayList returns Nothing, the playlist stays as
        ' it was.
        Dim PlaybackList As List(Of String) = OpenPlayList(AppPath & "AutoSave.pls")
        If PlaybackList IsNot Nothing Then
            AddPlayListWithFileList(PlaybackList)
        End If
        ShowLableDragDripHelp()
    End Sub

    ''' <summary>
    ''' Files given on the command line, or by a second launch: they replace the playlist and the
    ''' first one plays.
    ''' </summary>
    Public Sub NewArgumentsReceived(Args As String())
        ' Arguments that name no file or folder (options of a host, say) leave the playlist alone.
        If Not Args.Any(Function(Arg) File.Exists(Arg) Or Directory.Exists(Arg)) Then Exit Sub
        ' Playback starts from row 0. Me.Activate brings the window to the front when another
        ' launch passes the files in.
        DragDropPaths(Args, True)
        PlayAudio(0)
        Me.Activate()
    End Sub


#End Region

#Region "인터넷 라디오 관련"

    ''' <summary>
    ''' Playback stops before the radio window opens. If a radio form is already open, no second one
    ''' is shown.
    ''' </summary>
    Private Sub InternetRadioToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles InternetRadioToolStripMenuItem.Click
        StopAudio()


        If isInternetRadioFormShown() = False Then
            frmInternetRadio.Show(Me)
        End If
    End Sub

    Private Function isInternetRadioFormShown() As Boolean

        ' Checks Application.OpenForms for any open form of type frmInternetRadio.
        Return (From openForm As Form In Application.OpenForms().OfType(Of frmInternetRadio) Select openForm).Any()

    End Function

#End Region

    ''' <summary>
    ''' In a running message loop, Application.Exit ends the WinForms app. Without one, the process
    ''' exits with code 1. On Error Resume Next ignores any error during shutdown.
    ''' </summary>
    Private Sub EndProgram()
        On Error Resume Next

        If Application.MessageLoop Then
            'WinForms app
            System.Windows.Forms.Application.Exit()
        Else
            'Console app 
            System.Environment.Exit(1)
        End If
    End Sub

    ''' <summary>
    ''' Each stop step has its own Try, so a failure in one does not prevent the playlist save and
    ''' settings save that follow.
    ''' </summary>
    Private Sub frmMain_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            StopMediaRenderer()
        Catch ex As Exception

        End Try
        Try
            StopMediaServer()
        Catch ex As Exception

        End Try

        Try
            If AudioPlayer Is Nothing = False Then
                RemoveSoundDriver()
            End If
        Catch ex As Exception

        End Try
        ' The result of the save is ignored, and the form closes anyway.
        If SavePlayList(AppPath & "AutoSave.pls") = False Then
        End If
        ' The position timer stops before BassInitClose.Close runs.
        tmrCheckPosition.Stop()

        BassInitClose.Close()

        Try
            ' Size and location are saved only in the Normal state, so maximized or minimized
            ' bounds never replace the restore bounds.
            If Me.WindowState = FormWindowState.Normal Then
                My.Settings.MainFormSize = Me.Size
                My.Settings.MainFormLocation = Me.Location
            End If
            My.Settings.Save()
        Catch ex As Exception
            Debug.Print("폼 관련 설정 저장 오류")
        End Try
        Try
            CloseMasterVolume() '윈도우 체크기에 영향을 주므로... 곡의 변환값을 현재 값을 기록해 놓은 후에 해야
        Catch ex As Exception
        End Try
    End Sub


    Private Sub frmMain_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        EndProgram()
    End Sub


#Region "메인 폼을 이동 또는 크기 조절시 발생하는 코드"
    ''' <summary>
    ''' Only Normal-state bounds are stored. The Move handler below follows the same rule, so
    ''' maximizing does not overwrite the saved restore size or place.
    ''' </summary>
    Private Sub frmMain_Resize(sender As Object, e As System.EventArgs) Handles Me.Resize
        If Me.WindowState = FormWindowState.Normal Then My.Settings.MainFormSize = Me.Size
    End Sub
    Private Sub frmMain_Move(sender As Object, e As System.EventArgs) Handles Me.Move
        If Me.WindowState = FormWindowState.Normal Then My.Settings.MainFormLocation = Me.Location
    End Sub
#End Region

#Region "메인 폼 오픈 및 초기화"
    ''' <summary>
    ''' Sets up labels, undo history, window size and place, the playlist columns, an empty
    ''' playlist, the position timer and the repeat mode.
    ''' </summary>
    Private Sub InitControls()
        Me.LabelVersion.Text = ProgramVersion

        Me.LabelDragDropHelp.Text = rm.GetString("frmMain.LabelDragDropHelp")

        lblPCMFormat.Text = ""
        ' Under Mono the form's font scaling makes the title's label shorter than its own font,
        ' and a label line that does not fit is not drawn.
        lblSongTitle.Height = Math.Max(lblSongTitle.Height, lblSongTitle.Font.Height)

        ClearUndoRedo()

        DisplaySoundDriverName()

        ' Reload discards unsaved setting changes before the stored size and location are read.
        My.Settings.Reload()
        Me.Size = My.Settings.MainFormSize

        Dim bFailLocation As Boolean = False
        ' Example: on a 1920-pixel-wide screen, a saved X of 1915 is at least 1910, so the window
        ' moves to (0,0). Any negative coordinate does the same.
        If My.Settings.MainFormLocation.X < 0 Or My.Settings.MainFormLocation.Y < 0 Then
            bFailLocation = True
        End If
        If My.Settings.MainFormLocation.X >= My.Computer.Screen.Bounds.Width - 10 Then
            bFailLocation = True
        End If
        If My.Settings.MainFormLocation.Y >= My.Computer.Screen.Bounds.Height - 10 Then
            bFailLocation = True
        End If
        If bFailLocation = True Then
            Me.Location = New Point(0, 0)
        Else
            Me.Location = My.Settings.MainFormLocation
        End If

        '리스트뷰 관련
        With ListView
            .Clear()
            .View = View.Details
            .Scrollable = True
            .FullRowSelect = True
            .GridLines = True
            .MultiSelect = True
            .HeaderStyle = ColumnHeaderStyle.Nonclickable
            .AllowDrop = True

            ' Column widths are fractions of the list width. At 1000 pixels they are 80, 560, 100,
            ' 100, 60 and 60. FullPath and FullTime have width 0, which hides them while their
            ' values stay on each row.
            .Columns.Add("Track", CType(.Width * 0.08, Integer), HorizontalAlignment.Center)
            .Columns.Add("Title", CType(.Width * 0.56, Integer), HorizontalAlignment.Left)
            .Columns.Add("Length", CType(.Width * 0.1, Integer), HorizontalAlignment.Left)
            .Columns.Add("FullPath", 0, HorizontalAlignment.Left)
            .Columns.Add("FullTime", 0, HorizontalAlignment.Left)
            .Columns.Add("Format", CType(.Width * 0.1, Integer), HorizontalAlignment.Left)
            .Columns.Add("kHz", CType(.Width * 0.06, Integer), HorizontalAlignment.Left)
            .Columns.Add("bits", CType(.Width * 0.06, Integer), HorizontalAlignment.Left)

        End With

        ' A new empty list is created before LoadDefaultPlaylist fills it.
        PlayListFilepath = New List(Of String)

        cmdItemUp.Enabled = False
        cmdItemDown.Enabled = False


        With tmrCheckPosition
            ' A 20 ms interval gives about 50 ticks per second.
            .Interval = 20
            .Start()
        End With


        Repeat = cConfig.Values.RepeatState '반복 모드
        DisplayRepeat()

    End Sub

    ''' <summary>
    ''' Order matters here. System setup and captions come first, then controls, volume and audio
    ''' init. The window is shown before the saved playlist, the servers and any command-line files
    ''' are loaded.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        mCommon.InitSystem()
        SetMultilingualCaption()
        InitControls()
        InitMasterVolume()
        BassInitClose.Init()


        Me.WindowState = FormWindowState.Normal
        Me.Show()

#Region "Multi-thread 형태의 코드를 안정화 시키기 위한 코드"
        ' DoEvents lets the shown window paint before the slower playlist load and server startup.
        System.Windows.Forms.Application.DoEvents()
#End Region

        LoadDefaultPlaylist()


        If cConfig.Values.EnableMediaRenderer = True Then
            StartMediaRenderer()
        End If

        If cConfig.Values.EnableMediaServer = True Then
            StartMediaServer()
        End If

        Dim cliArgs As String() = Environment.GetCommandLineArgs()

        ' Element 0 is the program path and is removed. Only later elements are handed on as files
        ' or folders.
        If cliArgs.Count >= 2 Then
            Dim CliList As List(Of String) = cliArgs.ToList
            CliList.RemoveAt(0)
            NewArgumentsReceived(CliList.ToArray)
        End If
    End Sub
#End Region

End Class
