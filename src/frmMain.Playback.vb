Imports mDebug = System.Diagnostics.Debug
Imports System.IO
Imports System.Threading
Imports System.Runtime.InteropServices

Partial Public Class frmMain
    Inherits Form


    Private Sub DisplaySoundDriverName()
        Select Case cConfig.Values.SoundOutput
            Case Config.SoundOutputEnum.DirectSoundLongBuffer
                LabelNote1.Text = "Sound output: Direct Sound"
            Case Config.SoundOutputEnum.WasapiExclusive
                LabelNote1.Text = "Sound output: WASAPI Sound"   'WASAPI Exclusive
            Case Config.SoundOutputEnum.LocalNetwork
                LabelNote1.Text = "Sound output: UPnP/DLNA Network"

        End Select

    End Sub

    ''' <summary>
    ''' Creates the player for the chosen output and hands it to the network player. Both local
    ''' outputs use the one local player; LocalNetwork drives the renderer picked in the search
    ''' dialog. False when the device cannot be opened or no renderer is picked.
    ''' </summary>
    Friend Function ChangeSoundDriver(SoundOutput As Config.SoundOutputEnum) As Boolean
        Dim NewPlayer As iAudioPlayer
        Try
            Select Case SoundOutput
                Case Config.SoundOutputEnum.LocalNetwork
                    Dim SearchDevice As New frmUPnpSearchDevice
                    If SearchDevice.ShowDialog(Me) <> DialogResult.OK Then Return False
                    Dim UPnPController As New AudioPlayerUPnPController
                    Dim HttpServerPrefix As String = ""
                    If MediaServerWebServer IsNot Nothing Then HttpServerPrefix = MediaServerWebServer.GetLocationURI.ToString
                    UPnPController.SetNetworkDevice(SearchDevice.SeletedUPnPRenderder, HttpServerPrefix)
                    NewPlayer = UPnPController
                Case Else
                    NewPlayer = New AudioPlayerDirectSound_Streamming
            End Select
        Catch ex As Exception
            SetError(ex.Message)
            Return False
        End Try

        AudioPlayer = NewPlayer
        If networkPlayer IsNot Nothing Then
            SyncLock networkPlayer
                networkPlayer.SetAudioPlayer(AudioPlayer)
            End SyncLock
        End If
        Return True
    End Function

    ''' <summary>
    ''' Stops and closes the player; the next PlayAudio creates a new one through ChangeSoundDriver.
    ''' </summary>
    Private Sub RemoveSoundDriver()
        If AudioPlayer Is Nothing Then Exit Sub
        StopAudio()
        AudioPlayer.Closing()
        AudioPlayer = Nothing
        If networkPlayer IsNot Nothing Then
            SyncLock networkPlayer
                networkPlayer.SetAudioPlayer(Nothing)
            End SyncLock
        End If
    End Sub

    Public Sub StopAudio()
        If AudioPlayer Is Nothing Then Exit Sub
        AudioPlayer.StopAudio()
        Call DisplayPlayerStatus(True)
        ' -1 means no track is playing.
        PlayingTrackno = -1
        DIsplaySongInfo(-1)

    End Sub


    Public Sub PauseAudio()
        If AudioPlayer Is Nothing Then Exit Sub
        ' When paused, PauseAudio resumes. The button text always names the action of the next
        ' click. If neither paused nor playing, nothing happens.
        If AudioPlayer.Paused = True Then
            cmdPause.Text = "Pause"
            AudioPlayer.PauseAudio()
        Else
            If AudioPlayer.Playing = True Then
                AudioPlayer.PauseAudio()
                cmdPause.Text = "Resume" 'Pause 해제
            End If
        End If
    End Sub

    Public Sub PreAudio()
        PlayAudio(FindPreviouslyPlayableTrackNo)
    End Sub

    Public Sub NextAudio()
        PlayAudio(FindNextPlayableTrackNo)
    End Sub

    ''' <summary>
    ''' The Play button: the selected row, else the current track, else the first track (the first
    ''' of the shuffle order in Shuffle).
    ''' </summary>
    Public Sub PlayAudio()
        If ListView.SelectedIndices.Count > 0 Then
            PlayAudio(ListView.SelectedIndices(0))
        ElseIf PlayingTrackno >= 0 And PlayingTrackno < PlayListFilepath.Count Then
            PlayAudio(PlayingTrackno)
        ElseIf Repeat = RepeatEnum.Shuffle And PlayListFilepath.Count > 0 Then
            If ShuffleList Is Nothing OrElse ShuffleList.Count <> PlayListFilepath.Count Then CreateShuffleList()
            PlayAudio(ShuffleList(0))
        Else
            PlayAudio(0)
        End If
    End Sub

    ''' <summary>
    ''' Opens and plays one playlist row; a track number outside the list does nothing. The player
    ''' is created here when there is none. The timer is restarted, since a fatal error stops it.
    ''' </summary>
    Public Sub PlayAudio(TrackNo As Integer)
        If TrackNo < 0 Or TrackNo >= PlayListFilepath.Count Then Exit Sub
        If AudioPlayer Is Nothing Then
            If ChangeSoundDriver(cConfig.Values.SoundOutput) = False Then Exit Sub
            DisplaySoundDriverName()
        End If
        ' The shuffle order is rebuilt when rows were added or removed since it was made.
        If Repeat = RepeatEnum.Shuffle AndAlso (ShuffleList Is Nothing OrElse ShuffleList.Count <> PlayListFilepath.Count) Then CreateShuffleList()

        Dim TrackInfo As PlaylistFormatter.TrackInfo_Type = PlaylistFormatter.Decode(PlayListFilepath(TrackNo))
        Try
            If AudioPlayer.TypeOfPlayer = TypeOfAudioPlayer.UPnPNetwork Then
                Dim TrackDIDL As UPnPDIDL_Lite.ContainerItem = GetContentDirectoryTrackInfo(TrackNo)
                If TrackDIDL Is Nothing Then
                    Throw New ApplicationException(String.Format("자체 Media Server에 {0} 파일 관련 정보가 없습니다.", TrackInfo.Title))
                End If
                AudioPlayer.Open(TrackDIDL)
            Else
                AudioPlayer.Open(TrackInfo.Filepath, TrackInfo.StartTime, TrackInfo.Duration)
            End If
            AudioPlayer.PlayAudio()
        Catch ex As Exception
            StopAudio()
            SetError(ex.Message)
            Exit Sub
        End Try

        PlayingTrackno = TrackNo
        cmdPause.Text = "Pause"
        MoveListViewMarker(TrackNo)
        DIsplaySongInfo(TrackNo)
        tmrCheckPosition.Start()
    End Sub

    ''' <summary>
    ''' The rows in playing order: the shuffle order in Shuffle, otherwise the list order.
    ''' </summary>
    Private Function GetPlayingOrder() As List(Of Integer)
        If Repeat = RepeatEnum.Shuffle AndAlso ShuffleList IsNot Nothing AndAlso ShuffleList.Count = PlayListFilepath.Count Then
            Return ShuffleList
        End If
        Return Enumerable.Range(0, PlayListFilepath.Count).ToList
    End Function

    ''' <summary>
    ''' Next/previous by hand: one step in playing order, wrapping around, skipping rows whose
    ''' file is missing. -1 when no row can be played.
    ''' </summary>
    Private Function FindPlayableTrackNo(Direction As Integer) As Integer
        Dim Order As List(Of Integer) = GetPlayingOrder()
        Dim Count As Integer = Order.Count
        Dim Pos As Integer = Order.IndexOf(PlayingTrackno)
        ' With no current track, next starts at the first row and previous at the last.
        If Pos < 0 Then Pos = If(Direction > 0, -1, 0)
        For i As Integer = 1 To Count
            Dim TrackNo As Integer = Order(((Pos + Direction * i) Mod Count + Count) Mod Count)
            If File.Exists(PlaylistFormatter.Decode(PlayListFilepath(TrackNo)).Filepath) Then Return TrackNo
        Next
        Return -1
    End Function

    Private Function FindNextPlayableTrackNo() As Integer
        Return FindPlayableTrackNo(1)
    End Function

    Private Function FindPreviouslyPlayableTrackNo() As Integer
        Return FindPlayableTrackNo(-1)
    End Function

    ''' <summary>
    ''' The track that follows the current one on its own, by the repeat mode; -1 when playing
    ''' ends. It changes nothing, because the preload request and the song end both call it and
    ''' compare the results.
    ''' </summary>
    Private Function FindNextContiuePlayingTrack() As Integer
        Dim Order As List(Of Integer) = GetPlayingOrder()
        Dim Pos As Integer = Order.IndexOf(PlayingTrackno)
        If Pos < 0 Then Return -1
        Select Case Repeat
            Case RepeatEnum.RepeatOneSong
                Return PlayingTrackno
            Case RepeatEnum.RepeatAll
                Return Order((Pos + 1) Mod Order.Count)
            Case Else
                ' NoRepeat and Shuffle end after the last track of their order.
                If Pos + 1 >= Order.Count Then Return -1
                Return Order(Pos + 1)
        End Select
    End Function

    ''' <summary>
    ''' The player has already gone on to the preloaded track; only the track number follows it.
    ''' It runs on the playback thread, so the list and labels are left to the timer tick unless
    ''' bUpdateUI is True.
    ''' </summary>
    Private Sub MoveToNextSongWithoutPlaying(bUpdateUI As Boolean)
        PlayingTrackno = FindNextContiuePlayingTrack()
        If bUpdateUI Then
            MoveListViewMarker(PlayingTrackno)
            DIsplaySongInfo(PlayingTrackno)
        End If
    End Sub

    Private Sub CreateShuffleList()
        Dim Rnd As New Random
        ShuffleList = Enumerable.Range(0, PlayListFilepath.Count).OrderBy(Function(i) Rnd.Next).ToList
    End Sub

    Public Sub RepeatAudio()
        IncrementRepeat()
        DisplayRepeat()
    End Sub

    Private Sub DisplayRepeat()
        Select Case Repeat
            Case RepeatEnum.RepeatStart
                lblRepeat.Text = "No Repeat"
                lblRepeat.ForeColor = Color.DarkGray

            Case RepeatEnum.RepeatOneSong
                lblRepeat.Text = "Repeat One Song"
                lblRepeat.ForeColor = Color.Red
            Case RepeatEnum.RepeatAll
                lblRepeat.Text = "Repeat All"
                lblRepeat.ForeColor = Color.Red
            Case RepeatEnum.Shuffle
                lblRepeat.Text = "Shuffle Play"
                lblRepeat.ForeColor = Color.Red
                ' The shuffle order is rebuilt each time Shuffle is entered.
                CreateShuffleList()
        End Select
    End Sub

    Private Sub IncrementRepeat()
        ' Cycles RepeatStart, One Song, All, Shuffle and back. This relies on consecutive enum
        ' values with Shuffle last. Every change is saved to the config.
        Repeat = Repeat + 1
        If Repeat > RepeatEnum.Shuffle Then Repeat = RepeatEnum.RepeatStart
        cConfig.Values.RepeatState = Repeat
        cConfig.Save()

    End Sub
    '다음의 Delegator는 멀티스레드 제어부추의 UI 제어 처리 관련 내용이다.
    Private Sub AudioPlayer_FatalErrorHandler(ByVal ErrorMsg As String)


        DelayedThreadJobInNextTimerTick = DelayedThreadJobEnum.FatalError
    End Sub

    ''' <summary>
    ''' Delegate.Invoke runs on the thread that raised the event, not on the UI thread. The handler
    ''' only records a job, and the timer tick does the UI work.
    ''' </summary>
    Private Sub AudioPlayer_FatalError(ByVal ErrorMsg As String) Handles AudioPlayer.FatalError
        Dim Command As New AudioPlayer_FatalErrorDelegate(AddressOf AudioPlayer_FatalErrorHandler)
        Command.Invoke(ErrorMsg)

    End Sub

    Private Sub AudioPlayer_PreLoadPlayStart() Handles AudioPlayer.PreLoadPlayStart

        If isNetworkFilePlaying() Then   '네트워크 재생 상황
            If networkPlayer Is Nothing = False Then
                ' In network playback the event is forwarded to the network player under its lock,
                ' and no local preload is done.
                SyncLock networkPlayer
                    networkPlayer.AudioPlayer_PreLoadPlayStart()
                End SyncLock
            End If
            Exit Sub
        End If
        Debug.Print("미리 로드된 음악이 재생되고 있습니다.")

    End Sub
    '연속해서 PRE-LOAD할 파일이 존재할 경우 호출된다.
    Private Sub AudioPlayer_PreLoadRequest() Handles AudioPlayer.PreLoadRequest

        If isNetworkFilePlaying() Then
            'Remote Client인 경우 UPnP의 BASS Network 모듈로 처리되므로 Memory PreLoad하지 않는다.
            If networkPlayer Is Nothing = False Then
                SyncLock networkPlayer
                    Debug.Print("연속으로 재생할 파일이 있는지 확인합니다.")
                    networkPlayer.AudioPlayer_PreLoadRequest()
                End SyncLock
            End If
            Exit Sub
        End If

        ' A negative track number means there is no next track, so nothing is preloaded. A missing
        ' file is also skipped silently.
        Dim Trackno As Integer = FindNextContiuePlayingTrack()
        If Trackno < 0 Then
            Exit Sub
        End If
        Dim NextTrackInfo As PlaylistFormatter.TrackInfo_Type = PlaylistFormatter.Decode(PlayListFilepath(Trackno))
        Dim NextFileinfo As FileInfo = New FileInfo(NextTrackInfo.Filepath)
        If NextFileinfo.Exists = False Then
            Exit Sub
        End If
        Dim bNextStartedEvent_Sent As Boolean = False

        Select Case AudioPlayer.TypeOfPlayer
            Case TypeOfAudioPlayer.UPnPNetwork '자체 Media Server / Player 경우

                Dim NextTrackDIDL As UPnPDIDL_Lite.ContainerItem
                NextTrackDIDL = GetContentDirectoryTrackInfo(Trackno)
                ' Unlike the song-end path, a missing content-directory entry throws here instead
                ' of skipping.
                If NextTrackDIDL Is Nothing Then
                    Dim errMsg As String = String.Format("자체 Media Server에 {0} 파일 관련 정보가 없습니다.", NextTrackInfo.Title)
                    Throw New ApplicationException(errMsg)
                End If

                'Remote Client인 경우 UPnP의 BASS Network 모듈로 처리되므로 Memory PreLoad하지 않는다.
                AudioPlayer.PreLoad(NextTrackDIDL)
            Case Else
                If AudioPlayer.canMemoryPlay Then
                    ' Refresh paints "LOAD" at once, because the previous text is put back as soon
                    ' as PreLoad returns.
                    Dim SaveText As String = lblPlayerStatus.Text
                    lblPlayerStatus.Text = "LOAD"
                    lblPlayerStatus.Refresh()
                    AudioPlayer.PreLoad(NextFileinfo.FullName, NextTrackInfo.StartTime, NextTrackInfo.Duration)
                    lblPlayerStatus.Text = SaveText
                Else
                    AudioPlayer.PreLoad(NextFileinfo.FullName, NextTrackInfo.StartTime, NextTrackInfo.Duration)

                End If
        End Select


    End Sub
    'NextsongFilename은 Preload가 끝난 파일명을 인수로 받는다. 왜냐하면 각 옵션이 설정된 후의 Next트랙번호를 구해서 
    Private Sub AudioPlayer_SongEnd(ByVal NextSongFilename As String) Handles AudioPlayer.SongEnd

        If isNetworkFilePlaying() Then
            'Remote Client인 경우 UPnP의 BASS Network 모듈로 처리되므로 Memory PreLoad하지 않는다.
            If networkPlayer Is Nothing = False Then
                SyncLock networkPlayer
                    networkPlayer.AudioPlayer_SongEnd(NextSongFilename)
                End SyncLock
            End If
            Exit Sub
        End If


        ' Clears any pending job so that only the outcome of this song end is acted on.
        DelayedThreadJobInNextTimerTick = DelayedThreadJobEnum.None
        Dim Trackno As Integer = FindNextContiuePlayingTrack()
        If Trackno < 0 Then
            'Shuffle이나 Repeat가 NoRepeat일 경우는 최종 음악 연주가 끝난 것이므로 Track번호를 초기화
            DelayedThreadJobInNextTimerTick = DelayedThreadJobEnum.StopAudio
            Exit Sub
        End If

        Dim bNextStartedEvent_Sent As Boolean = False
        Dim NextTrackInfo As PlaylistFormatter.TrackInfo_Type = PlaylistFormatter.Decode(PlayListFilepath(Trackno))
        Dim NextFileinfo As FileInfo = New FileInfo(NextTrackInfo.Filepath)
        Select Case AudioPlayer.TypeOfPlayer
            Case TypeOfAudioPlayer.UPnPNetwork

                Dim NextTrackDIDL As UPnPDIDL_Lite.ContainerItem
                NextTrackDIDL = GetContentDirectoryTrackInfo(Trackno)
                If NextTrackDIDL Is Nothing Then
                    Exit Sub
                End If

                'Remote Client인 경우 UPnP의 BASS Network 모듈로 처리되므로 Play 명령을 내리지 않고
                If AudioPlayer.PreLoadFilename <> NextTrackDIDL.res.Value Then
                    'PreLoad에 문제가 있으므로 정지
                    DelayedThreadJobInNextTimerTick = DelayedThreadJobEnum.MediaRenderer_StopAudio
                    Exit Sub
                End If

                '중요: 한곡도 연주하지 않으면 AudioPlayer.Playing이 True가 되지 않음
                MoveToNextSongWithoutPlaying(False)
                DelayedThreadJobInNextTimerTick = DelayedThreadJobEnum.ListViewMarkerUpdate


            Case Else
                ' The player preloaded a file other than the track the current repeat/shuffle
                ' state now picks. A full PlayAudio is deferred to the timer tick instead of using
                ' the preload.
                If NextSongFilename <> NextFileinfo.FullName Then
                    DelayedThreadJobInNextTimerTick = DelayedThreadJobEnum.PlayAudioNextSong
                    Exit Sub
                End If

                ' With memory play the next file is opened and started here. Otherwise the player
                ' is already playing the preloaded stream, and only the track state moves on.
                If AudioPlayer.canMemoryPlay Then '메모리 로드가 가능하면 End of Stream Reading 후 Preloading한다.

                    AudioPlayer.Open(NextFileinfo.FullName, NextTrackInfo.StartTime, NextTrackInfo.Duration)

                    AudioPlayer.PlayAudio()
                    MoveToNextSongWithoutPlaying(False)
                    DelayedThreadJobInNextTimerTick = DelayedThreadJobEnum.ListViewMarkerUpdate
                Else
                    '이미 BASS Net로 Preload+Play가 되었으므로 Player Status를 다음 곡으로 변경만 함
                    MoveToNextSongWithoutPlaying(False)
                    DelayedThreadJobInNextTimerTick = DelayedThreadJobEnum.ListViewMarkerUpdate

                End If


        End Select




    End Sub

    '연주 관련 클릭 처리 시작
    Private Sub cmdPlay_Click(sender As Object, e As EventArgs) Handles cmdPlay.Click
        PlayAudio()
        Call ListView.Focus()
    End Sub

    Private Sub cmdStop_Click(sender As Object, e As EventArgs) Handles cmdStop.Click
        Call StopAudio()
        Call ListView.Focus()
    End Sub

    Private Sub cmdPause_Click(sender As Object, e As EventArgs) Handles cmdPause.Click
        Call PauseAudio()
        Call ListView.Focus()
    End Sub

    Private Sub lblPre_Click(sender As Object, e As EventArgs) Handles lblPre.Click
        Call PreAudio()
        Call ListView.Focus()
    End Sub

    Private Sub lblNext_Click(sender As Object, e As EventArgs) Handles lblNext.Click
        Call NextAudio()
        Call ListView.Focus()
    End Sub

    Private Sub cmdRepeat_Click(sender As Object, e As EventArgs) Handles cmdRepeat.Click
        Call RepeatAudio()
        Call ListView.Focus()
    End Sub


    Private Sub ListView_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles ListView.MouseDoubleClick

        Dim HitInfo As ListViewHitTestInfo = sender.HitTest(e.X, e.Y)
        ' A double click on empty space hits no item and is ignored.
        If HitInfo.Item Is Nothing Then Exit Sub

        PlayAudio(HitInfo.Item.Index)

    End Sub

    Private Sub tmrCheckPosition_Tick(sender As Object, e As EventArgs) Handles tmrCheckPosition.Tick
        Call UpdateUI()
    End Sub

    '외부에서 타이머를 STOP시키는 함수로
    Public Sub Remote_StoptmrCheckPosition()
        tmrCheckPosition.Stop()

    End Sub

    Private Sub UpdateUI()
        Static PauseBlinkCount As UInt32
        ' Together these lines exit whenever AudioPlayer is Nothing, except for a renderer PLAY,
        ' which creates the player. Another queued job is then not cleared and stays pending.
        If networkPlayer Is Nothing = True And AudioPlayer Is Nothing = True Then Exit Sub
        If networkPlayer Is Nothing = False And AudioPlayer Is Nothing = True And DelayedThreadJobInNextTimerTick <> DelayedThreadJobEnum.MediaRenderer_PlayAudio Then Exit Sub

        Dim SaveJobInNextTimerTick As DelayedThreadJobEnum
        ' The job is copied and the slot cleared before it is handled, so a job queued while this
        ' one runs is kept for the next tick.
        SaveJobInNextTimerTick = DelayedThreadJobInNextTimerTick
        DelayedThreadJobInNextTimerTick = DelayedThreadJobEnum.None


        Select Case SaveJobInNextTimerTick
            Case DelayedThreadJobEnum.None
            Case DelayedThreadJobEnum.ListViewMarkerUpdate
                DelayedThreadJobInNextTimerTick = DelayedThreadJobEnum.None
                MoveListViewMarker(PlayingTrackno)
                DIsplaySongInfo(PlayingTrackno)
            ' StopAudio and PlayAudioNextSong end the tick early, so the status display is not
            ' refreshed on this tick.
            Case DelayedThreadJobEnum.StopAudio
                StopAudio()
                Exit Sub

            Case DelayedThreadJobEnum.PlayAudioNextSong
                PlayAudio(FindNextContiuePlayingTrack)
                Exit Sub
            Case DelayedThreadJobEnum.FatalError
                RemoveSoundDriver()
                tmrCheckPosition.Stop()
                DisplayPlayerStatus(True)
                PlayingTrackno = -1
                DIsplaySongInfo(-1)

                Dim ErrMsg As String = rm.GetString("AudioPlayer.SoundDeviceError")
                SetError(ErrMsg)
                Exit Sub
            Case DelayedThreadJobEnum.MediaRenderer_UpdateSongInfo
                ' Integer.MaxValue as a track number marks a track played as a network renderer,
                ' not a playlist row.
                DIsplaySongInfo(Integer.MaxValue)

            Case DelayedThreadJobEnum.MediaRenderer_StopAudio
                If networkPlayer Is Nothing = False Then
                    SyncLock networkPlayer
                        networkPlayer.StopAudio()
                    End SyncLock
                End If
                DIsplaySongInfo(-1)
                ' Releases the thread waiting for the renderer stop to finish.
                StopControl_WaitHandle.Set()
                sendMediaRendererEventNotify()
                Exit Sub    'Check Position Routine 종료
            Case DelayedThreadJobEnum.MediaRenderer_PlayAudio
                With networkPlayer
                    If AudioPlayer Is Nothing Then
                        If ChangeSoundDriver(cConfig.Values.SoundOutput) = False Then
                            PlayControl_ErrorMessage = "Player Error: Sound device not found"
                            PlayControl_WaitHandle.Set()
                            Exit Sub
                        End If
                        DisplaySoundDriverName()
                    End If

                    Dim ErrMsg As String = ""
                    If .PlayAudio(ErrMsg) Then
                        PlayControl_ErrorMessage = ""

                        PlayingTrackno = Integer.MaxValue
                        DIsplaySongInfo(Integer.MaxValue)
                    Else
                        .SetAlbumArtNothing()
                        PlayControl_ErrorMessage = ErrMsg
                    End If
                    ' The play waiter is released once PlayAudio's result is stored.
                    PlayControl_WaitHandle.Set()
                    sendMediaRendererEventNotify()
                End With
            Case DelayedThreadJobEnum.MediaRenderer_PauseAudio
                SyncLock networkPlayer
                    networkPlayer.PauseAudio()
                End SyncLock

                ' Releases the thread waiting for the renderer pause.
                PauseControl_WaitHandle.Set()
                sendMediaRendererEventNotify()

            Case DelayedThreadJobEnum.MediaRenderer_FatalError
                SyncLock networkPlayer
                    networkPlayer.Close()
                End SyncLock
                DisplayPlayerStatus(True)
                DIsplaySongInfo(-1)
                sendMediaRendererEventNotify()

                Dim errMsg As String = "Sound Device Error"
                SetError(errMsg, "Error", PlayControl_ErrorMessage)
                PlayControl_ErrorMessage = ""
                Exit Sub    'Check Position Routine 종료

        End Select

        'Pre-Load과정이 끝나거나 이전에 Preload 과정이 끝난 상태에서 재생이 중지되서 PLAY 버튼을 중지한 경우 STOP절차로 넘어간다.
        If AudioPlayer.CanPreLoad = True Then
            ' A player that can preload and has stopped after advancing past position 0 has run
            ' out of tracks, so the UI is put into the stopped state.
            If AudioPlayer.CUrrentPosition > 0 And AudioPlayer.State = AudioStateFlags.Stopped Then
                ' The renderer's track has ended: a next URI that the player did not switch to plays
                ' now, else the transport stops; either way the subscribers hear it.
                If isNetworkFilePlaying() Then
                    Dim bNextURIPlaying As Boolean
                    SyncLock networkPlayer
                        bNextURIPlaying = networkPlayer.AudioPlayer_Stopped()
                    End SyncLock
                    sendMediaRendererEventNotify()
                    If bNextURIPlaying Then
                        DIsplaySongInfo(Integer.MaxValue)
                        Exit Sub
                    End If
                End If
                Me.StopAudio()
                Exit Sub
            End If
        End If

        If AudioPlayer.State = AudioStateFlags.Paused Then
            ' Blinks the status label while paused. It is disabled when the counter mod 100 is 51
            ' to 99, so it is off 49 ticks and on 51 ticks of every 100.
            PauseBlinkCount = PauseBlinkCount + 1
            If (PauseBlinkCount Mod 100) > 50 Then
                lblPlayerStatus.Enabled = False
            Else
                lblPlayerStatus.Enabled = True
            End If
        Else
            lblPlayerStatus.Enabled = True
        End If
        Call DisplayPlayerStatus(False)
    End Sub

    'Current Position과 전체 길이를 MM:SS MM:SS 형태로 변환하여 문자열로 반환한다.

    Private Function CaclTrackMMSS(ByRef timeSec As Double) As String

        ' Whole seconds, so 59.6 shows as "00:59". Example: 125 gives 2 and 5, shown as "02:05".
        ' From 100 minutes on, the minutes take three digits.
        Return Format((Int(timeSec) \ 60), "00") + Format(Int(timeSec) Mod 60, ":00")
    End Function

    ''' <summary>
    ''' STOP/PLAY/PAUSE and "track-mm:ss". bForce shows the stopped state, with or without a player.
    ''' </summary>
    Private Sub DisplayPlayerStatus(bForce As Boolean)
        If bForce Or AudioPlayer Is Nothing Then
            lblPlayerStatus.Text = "STOP"
            lblPosition.Text = "0-00:00"
            Exit Sub
        End If
        Select Case AudioPlayer.State
            Case AudioStateFlags.Running
                lblPlayerStatus.Text = "PLAY"
            Case AudioStateFlags.Paused
                lblPlayerStatus.Text = "PAUSE"
            Case AudioStateFlags.TRANSITIONING
                lblPlayerStatus.Text = "LOAD"
            Case Else
                lblPlayerStatus.Text = "STOP"
                lblPosition.Text = "0-00:00"
                Exit Sub
        End Select
        Dim TrackNo As Integer = 0
        If PlayingTrackno >= 0 And PlayingTrackno < PlayListFilepath.Count Then TrackNo = PlayingTrackno + 1
        lblPosition.Text = TrackNo.ToString & "-" & CaclTrackMMSS(AudioPlayer.CUrrentPosition)
    End Sub

    ''' <summary>
    ''' Title, artist/album, album art and format of a track. -1 clears them; Integer.MaxValue is
    ''' the track that a control point plays through the renderer.
    ''' </summary>
    Private Sub DIsplaySongInfo(TrackNo As Integer)
        If TrackNo < 0 Or AudioPlayer Is Nothing Then
            lblSongTitle.Text = "-"
            lblArtistAndAlbum.Text = "-"
            lblPCMFormat.Text = ""
            picAlbumnImage.Image = Nothing
            Exit Sub
        End If
        lblPCMFormat.Text = AudioPlayer.PlayFileFormattedString
        If TrackNo = Integer.MaxValue Then
            lblSongTitle.Text = AudioPlayer.GetCurrentPlayingFilename
            lblArtistAndAlbum.Text = "UPnP/DLNA Media Renderer"
            Exit Sub
        End If
        If TrackNo >= PlayListFilepath.Count Then Exit Sub

        Dim TrackInfo As PlaylistFormatter.TrackInfo_Type = PlaylistFormatter.Decode(PlayListFilepath(TrackNo))
        Dim Folder As String = Path.GetDirectoryName(TrackInfo.Filepath)
        lblSongTitle.Text = TrackInfo.Title
        ' The album's artist and title from AlbumnInfo.xml, else the folder's name.
        Dim AlbumnInfoData As New AlbumnInfo.AlbumnInfo_Type
        If AlbumnInfo.Load(Path.Combine(Folder, "AlbumnInfo.xml"), AlbumnInfoData, "") Then
            lblArtistAndAlbum.Text = AlbumnInfoData.Artist & " / " & AlbumnInfoData.Title
        Else
            lblArtistAndAlbum.Text = New DirectoryInfo(Folder).Name
        End If
        picAlbumnImage.Image = UPnPContentDirectory.GetPlaylistAlbumImageIfExist(Folder, picAlbumnImage.Size)
    End Sub

    ''' <summary>
    ''' The playing row is shown in bold and scrolled into view.
    ''' </summary>
    Private Sub MoveListViewMarker(TrackNo As Integer)
        For i As Integer = 0 To ListView.Items.Count - 1
            ListView.Items(i).Font = Me.ListView.Font
        Next
        If TrackNo < 0 Or TrackNo >= ListView.Items.Count Then Exit Sub
        ListView.Items(TrackNo).Font = New Font(Me.ListView.Font, FontStyle.Bold)
        ListView.Items(TrackNo).EnsureVisible()
    End Sub

    'ListView의 트랙번호 Subitem을 재정비한다.
    Private Sub RecalcListViewTrackNo()
        Dim result As New List(Of String)
        Dim SortByListview As New List(Of Integer)
        SyncLock PlayListFilepath
            Dim i As Integer
            For i = 0 To ListView.Items.Count - 1
                '원인은 모르겠지만 트랙번호가 문자열 형태로 변환되어 있다.
                SortByListview.Add(Val(ListView.Items(i).SubItems(0).Text) - 1)
                ListView.Items(i).SubItems(0).Text = (i + 1).ToString   'Start=1
                ListView.Items(i).Font = Me.ListView.Font
            Next

            'ListView에 Drag&Drop 변경된 것을 PlayListFilepath 순서를 변경해 준다.
            For i = 0 To ListView.Items.Count - 1
                ' Rebuilds the path list in the new row order. The row count must equal
                ' PlayListFilepath's count, and every old number must be a valid index.
                result.Add(PlayListFilepath(SortByListview(i)))
            Next

            PlayListFilepath = result

            ' The content directory is rebuilt from the new order so network track lookups by
            ' index match the rows.
            CreateContentDirectoryFromPlaylist(PlayListFilepath)

        End SyncLock
    End Sub

    'ListView 내부의 Row Drag&Drop 를 처리한다. 
    Private Sub ListViewItemDrag(sender As Object, e As ItemDragEventArgs) Handles ListView.ItemDrag
        Dim sourceListView As System.Windows.Forms.ListView = CType(sender, System.Windows.Forms.ListView)

        ' Get the selected items list
        'ListView에서 선택된 Items의 컬리선을 가져온다.
        Dim selected As New List(Of ListViewItem)
        For Each selected_item As ListViewItem In sourceListView.SelectedItems
            '선택된 ITEms의 컬렉션을 ListViewItem 타입을 지닌 List로 변환한다.
            selected.Add(selected_item)

        Next

        ' Initiate drag and drop
        '첫번째 인수는 사ㅣ용자 정의 형태이여야 한다는 규칙을 따르고, 실제로는 하부 문자열 형태로 넘어간다.

        Dim effect As DragDropEffects = sourceListView.DoDragDrop(New DataObject("System.Collections.Generic.List(Of System.Windows.Forms.ListViewItem)", selected), DragDropEffects.Move)

    End Sub

    'ListView에 OLE Drag&Drop File, Directory을 담을 수 있도록 한다.
    'DragEnter 이벤트는 DragDrop과 DragOver 윈도우 메시지 처리시에 발생하여 1) Data Format 확인 우 마우스 DropEffects를 반환한다.
    Private Sub ListViewDragEnter(sender As Object, e As DragEventArgs) Handles ListView.DragEnter
        Dim bNeedUpdate As Boolean = False

        ' An Explorer file drop is a copy into the list. The internal row list is a move, and
        ' anything else is refused.
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            '파일명을 String[]로 가지고 있는 형태이면,
            e.Effect = DragDropEffects.Copy
        ElseIf e.Data.GetDataPresent("System.Collections.Generic.List(Of System.Windows.Forms.ListViewItem)") = True Then
            e.Effect = DragDropEffects.Move
        Else
            e.Effect = DragDropEffects.None
        End If

    End Sub
    '파일의 수가 적으므로 실행 효율을 무시하고 가독성을 중시한다.
    Private Sub DropFoler_이름_sort(ByVal paths() As String, ByRef FolderList As List(Of String), ByRef FilesList As List(Of String))
        FolderList = New List(Of String)
        FilesList = New List(Of String)
        ' Entries that are not existing folders, including missing paths, go to the file list.
        Dim i As Integer
        For i = 0 To paths.Count - 1
            If IO.Directory.Exists(paths(i)) Then
                FolderList.Add(paths(i))
            Else
                FilesList.Add(paths(i))
            End If
        Next
        ' Folders are sorted ascending by path only when there are two or more.
        If FolderList.Count < 2 Then Exit Sub 'Sort 처리하지 않는다.
        FolderList.Sort()
    End Sub

    '폴더드랍 시에 찾은 파일에 매칭하여 트랙번호 형식 확인과, 오디오 2-Ch 파일여부를 확인한다.
    Private Function 트랙번호형식파일소트처리(ByRef Paths() As String) As List(Of String)
        Dim i As Integer
        Dim SongFIles As New List(Of FileInfo)
        Dim InvalidFiles As New List(Of FileInfo)
        For i = 0 To Paths.Count - 1
            ' The first folder in Paths is handled alone: the function recurses on that folder's
            ' files and returns. Other entries in Paths are dropped, and subfolders are not
            ' searched.
            If IO.Directory.Exists(Paths(i)) Then
                'Directory이면 이전 진행된 트랙처리를 중단하고 다시 폴더드랍 처리를 한져야 할지 조사
                Dim MDirectory As New DirectoryInfo(Paths(i))
                Dim MFiles As FileInfo() = MDirectory.GetFiles
                Dim MPaths() As String = Nothing
                Array.Resize(MPaths, MFiles.Count)
                Dim j As Integer
                For j = 0 To MFiles.Count - 1
                    MPaths(j) = MFiles(j).FullName
                Next

                ' After Array.Resize MPaths is never Nothing, so an empty folder returns an empty
                ' list.
                If MPaths Is Nothing = False Then Return 트랙번호형식파일소트처리(MPaths)
            End If
        Next

        Dim MSongFile As String
        For Each MSongFile In Paths
            If IO.File.Exists(MSongFile) Then
                Dim FileInfo As New IO.FileInfo(MSongFile)

                Dim File As String = FileInfo.Name
                Select Case GetFileExtension(File).ToUpperInvariant
                    'BASS.Net로 Stream 정보를 얻을 수 있는 2-Ch Audio File인지 확인
                    Case "WAV" '2채널인지 확인
                        With WaveHeader
                            .ReadHeaderFormat(FileInfo.FullName)
                            ' Only 2-channel files are accepted. Mono and multichannel files are
                            ' skipped.
                            If .Channels <> 2 Then
                                Continue For
                            End If
                        End With
                        SongFIles.Add(FileInfo)
                    Case "FLAC"
                        With FlacHeader
                            .ReadMetadata(FileInfo.FullName)
                            If .Channels <> 2 Then
                                Continue For
                            End If
                        End With
                        SongFIles.Add(FileInfo)

                    Case "APE"
                        ' Continue For inside Using still disposes the stream before moving on.
                        Using streamL As New BassStream(FileInfo.FullName, 0, 0)

                            If streamL.Format.Channels <> 2 Then
                                Continue For
                            End If
                        End Using
                        SongFIles.Add(FileInfo)
                    Case "DSF", "DFF"

                        With DSDHeader
                            .ReadHeader(FileInfo.FullName)
                            If .m_Format.ChannelNum <> 2 Then
                                Continue For
                            End If
                        End With
                        SongFIles.Add(FileInfo)
                    ' Only these extensions are accepted, so an .mp4 file is skipped.
                    Case "MP3", "AAC", "M4A" 'Pure AAC Audio를 지원한다. Playlist에 음악 파일명이 다음과 같이 지정되어 있다면 지원되지 않음 "01 My Best Albume.mp4"
                        Using streamL As New BassStream(FileInfo.FullName, 0, 0)
                            If streamL.Format.Channels <> 2 Then
                                Continue For
                            End If
                        End Using
                        SongFIles.Add(FileInfo)
                    Case "CUE" '자체 개발한 CUE Sheet Parser ANSI DBCS SUPPORT + CP-UTF-8
                        Dim CueParser As New CueSheetParser(FileInfo.FullName)
                        'Cue Sheet와 연관된 오디오 화일을 찾아서 정상적으로 연결되었는지 확인해야 한다.
                        If String.IsNullOrEmpty(GetQueSheetAudioFilename(FileInfo.FullName)) = True Then
                            Debug.Print("Cue Sheet에 대응하는 오디오 파일을 찾을 수 없습니다: " & FileInfo.FullName)
                            Continue For
                        Else
                            SongFIles.Add(FileInfo)

                        End If
                    ' DSD_TEST is accepted without any header check. Its duration is fixed at 600.
                    Case "DSD_TEST"

                        SongFIles.Add(FileInfo)

                    Case Else
                        Continue For 'WAve파일이 아니면 다음으로 진행

                End Select

            End If
        Next

        '파일명이 트랙번호순으로 되어 있지 않으면 소트하지 않는다.
        If bSortableTrackFormat(SongFIles) = True Then
            'Track번호순으로 재배열한다. 
            SongFIles.Sort(AddressOf CompareByNameOnly)
        End If
        '폴더가 아닌 파일 List를 조회하여 재생파일로 변환한다.
        '소트처리된 것이므로 새로운 List Var를 만드는것
        Dim result As New List(Of String)
        Dim k As Integer
        For k = 0 To SongFIles.Count - 1
            result.Add(SongFIles(k).FullName)
        Next



        Return result
    End Function

    'Cue Sheet가 있을 때 같은 이름을 지닌 오디오 파일명을 찾는 것으로 Audio파일이 실제 존재하는 것인지 조사한 후
    'null을 벗어나면 반환되는 문자열을 사용하면 된다.
    '확장자 리스트는 GetTrackInfoInCueSheet에 일부 수정 되여 사용되었다.
    Private Function GetQueSheetAudioFilename(QueSheetFilePath As String) As String
        ' The first extension found wins when several audio files share the cue sheet's name.
        ' ChangeExtension accepts the extension with or without the dot. Nothing is returned when
        ' no file matches.
        Dim MExtentionList() As String = {".wav", ".flac", ".ape", ".mp3", ".aac", "m4a"}
        Dim j As Integer

        For j = 0 To MExtentionList.Count - 1
            If IO.File.Exists(Path.ChangeExtension(QueSheetFilePath, MExtentionList(j))) = True Then
                Return Path.ChangeExtension(QueSheetFilePath, MExtentionList(j))
            End If
        Next

        Return Nothing
    End Function


    '해당 파일에 대한 Duration 정보를 반환한다.
    Private Function GetDurationFromAudioFile(Filepath As String) As Double
        Dim xFileInfo As New IO.FileInfo(Filepath)

        Dim MFile As String = xFileInfo.Name
        Select Case GetFileExtension(MFile).ToUpperInvariant
            'BASS.Net로 Stream 정보를 얻을 수 있는 2-Ch Audio File인지 확인
            Case "WAV" '2채널인지 확인
                With WaveHeader
                    .ReadHeaderFormat(xFileInfo.FullName)
                    Return .Duration

                End With

            Case "FLAC"
                With FlacHeader
                    .ReadMetadata(xFileInfo.FullName)
                    Return .Duration

                End With
            Case "APE"
                Using streamL As New BassStream(xFileInfo.FullName, 0, 0)
                    Return streamL.Duration
                End Using
            Case "DSF", "DFF"
                With DSDHeader
                    .ReadHeader(xFileInfo.FullName)
                    Return .Duration

                End With
            Case "MP3", "AAC", "M4A"
                'AAC의 경우 확장자가 대문자인 경우 화일명 소트 정보를 파악하지 못하는데 특히 M4Aending 파일의 경우 발생. iTune에서 이런 식으로 만듬.
                Using streamL As New BassStream(xFileInfo.FullName, 0, 0)
                    Return streamL.Duration
                End Using
            Case "DSD_TEST"

                Return 600
            Case Else
                ' Unknown extensions report a duration of 0.
                Return 0
        End Select

    End Function


    Private Function CompareNumberFormatedString(ByVal x As String, ByVal y As String) As Integer
        ' A single leading digit is padded with "0". Example: "2.flac" becomes "02.flac"; Val
        ' gives 2, "10.flac" gives 10, so track 2 sorts before track 10, though plain text order
        ' would put "10" first.
        If bOnlyFirstOneLetterisNumeric(x) = True Then
            x = "0" + x
        End If
        If bOnlyFirstOneLetterisNumeric(y) = True Then
            y = "0" + y
        End If
        ' If either name does not start with a digit, plain string comparison is used.
        If Char.IsDigit(x(0)) = False Or Char.IsDigit(y(0)) = False Then
            Return x.CompareTo(y)
        End If

        Dim NumberOrder As Integer = Val(x).CompareTo(Val(y))
        ' Equal numbers fall back to text order, e.g. "01a" before "01b".
        If NumberOrder = 0 Then
            Return x.CompareTo(y)
        End If

        Return NumberOrder
    End Function


    Private Function CompareByNameOnly(ByVal x As IO.FileInfo, ByVal y As IO.FileInfo) As Integer
        Return CompareNumberFormatedString(x.Name, y.Name)
    End Function

    Private Function bFirstTwoLetterIsNumeric(str As String) As Boolean
        If str Is Nothing Then
            Return False
        End If
        '길이가 2 미만이면 무효하므로
        If str.Count < 2 Then
            Return False
        End If

        '앞의 2자가 모두 숫자라면
        If Char.IsDigit(str(0)) And Char.IsDigit(str(1)) Then
            Return True
        End If
        Return False

    End Function

    Private Function bFirstOneLetterIsNumeric(str As String) As Boolean
        If str Is Nothing Then
            Return False
        End If
        '길이가 1 미만이면 무효하므로
        If str.Count < 1 Then
            Return False
        End If

        Return Char.IsDigit(str(0))
    End Function

    '첫문자가 숫자이나, 두번째 문제는 문자가 아닌 경우 0을 삽입하므로 
    Private Function bOnlyFirstOneLetterisNumeric(str As String) As Boolean
        If str Is Nothing Then
            Return False
        End If
        '길이가 1 미만이면 무효하므로
        If str.Count < 1 Then
            Return False
        End If

        ' Example: "7" and "7-x" return True, while "07" returns False and needs no padding.
        If str.Count = 1 And Char.IsDigit(str(0)) = True Then
            Return True
        Else

            Return Char.IsDigit(str(0)) And Char.IsDigit(str(1)) = False
        End If
    End Function

    Private Function bSortableTrackFormat(ByRef SongFIles As List(Of FileInfo)) As Boolean
        ' An empty list counts as not sortable, so no sort is attempted.
        If SongFIles.Count = 0 Then Return False
        Dim i As Integer
        For i = 0 To SongFIles.Count - 1
            If bFirstOneLetterIsNumeric(SongFIles(i).Name) = False Then
                Return False
            End If

        Next
        Return True
    End Function


End Class
