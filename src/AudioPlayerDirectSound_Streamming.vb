' Plays a local or network audio stream through a DirectSound secondary buffer half a second long,
' which a dedicated play thread refills one half at a time from an AudioBufferAsyncReader. Open
' builds the stream status, the device buffer with its two notification positions, and the reader.
' PlayAudio then starts PlayThreadSub, which writes two start-up halves, starts looping playback,
' and waits on the notification of each half that has just played so it can refill that half.
' PreLoad hands the reader a following stream with the same PCM format, and the thread switches to
' it at stream end without stopping the device buffer. A format mismatch instead sets a flag that
' ends playback. StopAudio, which Open also calls while a play thread exists, closes the thread
' before releasing the reader and the buffer.
Imports SharpDX.DirectSound
Public Class AudioPlayerDirectSound_Streamming
    Implements iAudioPlayer, IDisposable
    ''' <summary>
    ''' Length of the device buffer, so each half holds 0.25 s. Example: 44.1 kHz 16-bit stereo is
    ''' 176400 bytes per second, giving an 88200-byte buffer and 44100-byte halves.
    ''' </summary>
    Protected Const bufferTimeInSec As Single = 0.5
    ''' <summary>
    ''' The reader is allowed 3 / 0.25 = 12 half-buffer blocks. CUrrentPosition also uses this value
    ''' to request a preload once less than 3 * 1.5 = 4.5 s remain.
    ''' </summary>
    Protected TotalBufferTimeInSec As Integer = 3
    ''' <summary>
    ''' CloseThread sets this. The play thread checks it before and after each wait, and it also
    ''' skips the final drain sleep.
    ''' </summary>
    Dim FastThreadStop As Boolean = False
    ''' <summary>
    ''' Used only at the end of the play thread, doubled to 500 ms, which is the playing time of the
    ''' whole device buffer.
    ''' </summary>
    Private Const latencyMilliseconds As Integer = 250
#Region "Private field"
    Protected ds As DirectSound
    Protected SecondaryBuffer As SharpDX.DirectSound.SecondarySoundBuffer
    ''' <summary>
    ''' Entry 0 signals that the first half has finished playing, and entry 1 signals the same for
    ''' the second half. The play thread picks the entry by NotifyEventNo Mod 2.
    ''' </summary>
    Protected BufferFillNotifications As NotificationPosition() = New NotificationPosition(1) {}
    ''' <summary>
    ''' Scratch array reused for every half write. Open sizes it to exactly half of BufferBytes.
    ''' </summary>
    Protected HalfBufferBytesArr As Byte()
    Protected BufferDescription As SharpDX.DirectSound.SoundBufferDescription
    ''' <summary>
    ''' Count of half writes since the thread started. Its parity selects both the half to write
    ''' next and the handle to wait on. On a song switch it is cut back to its parity, so the next
    ''' half is unchanged and CUrrentPosition counts the new song from that point.
    ''' </summary>
    Protected NotifyEventNo As Integer = 0

#End Region

#Region "Audio Events"
    Public Event PreLoadPlayStart() Implements iAudioPlayer.PreLoadPlayStart
    Public Event PreLoadRequest() Implements iAudioPlayer.PreLoadRequest

    Public Event SongEnd(NextSongFilename As String) Implements iAudioPlayer.SongEnd

    Public Event FatalError(Message As String) Implements iAudioPlayer.FatalError
    Private ThreadFatalErrorMessage As String

    ''' <summary>
    ''' PreLoad sets this when the next stream's PCM format differs from the current one. The play
    ''' thread reads it when the current stream ends with no next stream queued, raises SongEnd with
    ''' an empty name, and clears it.
    ''' </summary>
    Protected b다음곡이있으나_장치초기화를_위해_중지됨 As Boolean = False
#End Region
#Region "Private Property"


    ''' <summary>
    ''' Written by both the caller's thread and the play thread. The play loop ends once this is
    ''' Stopped, and PauseAudio only acts on Running or Paused.
    ''' </summary>
    Protected PlaybackState As AudioStateFlags
    ''' <summary>
    ''' Bounds the final wait of the play thread for the reader's ReadFinish to 1000 ms.
    ''' </summary>
    Protected cTimer As New Stopwatch 'Play Stopper를 위한 타이머
    Protected PlayTimDiffCalcTimer As New Stopwatch

    Private playThread As Threading.Thread
    ''' <summary>
    ''' Handshake flag: PlayAudio spins until the play thread sets it, either at the thread's start
    ''' or on a start-up error.
    ''' </summary>
    Private playThreadLoopBegin As Boolean
    ''' <summary>
    ''' Holds fsCurrent and fsNext. Both FillDeviceBuffer and PreLoad lock on this object, so
    ''' reading the current stream and queueing the next stream never overlap. CloseStream discards
    ''' it, and Open creates it again when it is absent.
    ''' </summary>
    Protected AudioBufferAsync As AudioBufferAsyncReader

#End Region
#Region "Public Property"


#End Region

    Protected Delegate Sub SongEndEventCallback(ByVal NextSongFilename As String)


    ''' <summary>
    ''' SongEnd carries the filename read from fsNext at the moment of the call. It must therefore
    ''' run before fsCloseAndSwitch replaces fsNext.
    ''' </summary>
    Public Sub RaiseEventThreadSafe(ByVal NextSongFilename As String)
        RaiseEvent SongEnd(AudioBufferAsync.fsNext.AudioFilename)
    End Sub
    Private Sub RaiseSongEndEvent(ByVal NextSongFilename As String)
        ' Delegate Invoke is synchronous, so SongEnd handlers run on the play thread and finish
        ' before the stream switch.
        Dim ToInvoke As New SongEndEventCallback(AddressOf Me.RaiseEventThreadSafe)
        ToInvoke.Invoke(NextSongFilename)
    End Sub

    ''' <summary>
    ''' Position in seconds within the current stream. It is 0 with no stream and never exceeds
    ''' Duration. The setter does nothing.
    ''' </summary>
    Public Property CUrrentPosition As Double Implements iAudioPlayer.CUrrentPosition
        Get
            If Me.AudioBufferAsync Is Nothing Then Return 0
            If Me.AudioBufferAsync.fsCurrent Is Nothing Then Return 0
            Dim playcursor, writecursor As Integer
            ' GetCurrentPosition2 in the buffer flags makes this return the precise play cursor,
            ' in bytes from the buffer start.
            Me.SecondaryBuffer.GetCurrentPosition(playcursor, writecursor)
            ' Cursor bytes divided by bytes per second give the offset inside the buffer, 0 to 0.5
            ' s. Example: 44100 / 176400 = 0.25 s.
            Dim buffertime As Double = playcursor / Me.BufferDescription.Format.AverageBytesPerSecond
            ' NotifyEventNo counts half-buffer refills (2 after the start-up fill), and two refills
            ' make one wrap of the 0.5 s device buffer. Integer division gives the wraps completed,
            ' and halving turns them into seconds. Example: NotifyEventNo 9 gives 7\2 = 3 wraps =
            ' 1.5 s, plus the cursor offset inside the buffer.
            ' A refill the play thread has not made yet for the half the cursor has just left counts
            ' as made: the cursor is in the second half exactly when the count is odd.
            Dim FilledCount As Integer = Me.NotifyEventNo
            If (playcursor >= Me.BufferDescription.BufferBytes / 2) <> (FilledCount Mod 2 = 1) Then FilledCount += 1
            Dim NotifyTime As Double = Math.Max(FilledCount - 2, 0) \ 2 '버퍼 횟수에 따른 보정
            NotifyTime = NotifyTime / 2 '버퍼의 절반 횟수에 따른 보정
            Dim CurrentPos As Double = buffertime + NotifyTime

            ' Rounding in the wrap count can overshoot the real end, so the result is clamped to
            ' Duration.
            If CurrentPos > Me.Duration Then
                Return Me.Duration
            End If

            ' The request fires at most once per stream, because fsCurrent carries the
            ' bPreLoadRequested flag. Example: Duration 200 and position 196 leave 4 s, which is
            ' under 4.5 s, so PreLoadRequest is raised on whichever thread read the property.
            If Me.AudioBufferAsync.fsCurrent.bPreLoadRequested = False Then
                If Me.Duration - CurrentPos < Me.TotalBufferTimeInSec * 1.5 Then
                    Me.AudioBufferAsync.fsCurrent.bPreLoadRequested = True
                    RaiseEvent PreLoadRequest()
                End If
            End If
            Return CurrentPos
        End Get
        Set(value As Double)

        End Set
    End Property

    ''' <summary>
    ''' Stream length is rounded down to whole sample frames and then divided by bytes per second.
    ''' It returns 0 when no stream is open.
    ''' </summary>
    Public ReadOnly Property Duration As Double Implements iAudioPlayer.Duration
        Get
            If Me.AudioBufferAsync Is Nothing Then Return 0
            If Me.AudioBufferAsync.fsCurrent Is Nothing Then Return 0
            If Me.AudioBufferAsync.fsCurrent.AudioStream Is Nothing Then Return 0

            ' Integer division drops a trailing partial frame. Example: 1000003 bytes with
            ' BlockAlign 4 gives 250000 frames, which is 1000000 bytes and about 5.67 s at 176400
            ' bytes per second.
            Dim AlignedBytes As Double = Me.AudioBufferAsync.fsCurrent.AudioStream.Length \ Me.AudioBufferAsync.fsCurrent.PCMFormat.BlockAlign
            AlignedBytes = AlignedBytes * Me.AudioBufferAsync.fsCurrent.PCMFormat.BlockAlign
            Return (AlignedBytes / Me.AudioBufferAsync.fsCurrent.PCMFormat.AverageBytesPerSecond)
        End Get

    End Property

    ''' <summary>
    ''' Picks a reader by file extension, then builds the device buffer and reader for that stream's
    ''' format. It needs the DirectSound device created by New, and throws if the file does not
    ''' exist.
    ''' </summary>
    Public Sub Open(Filename As String, StartTime As Double, DurationTime As Double) Implements iAudioPlayer.Open
        ' A play thread not yet closed, even one that stopped by itself and is still letting its
        ' last buffer play, makes Open stop it and release the old stream and buffer first.
        If Me.playThread IsNot Nothing Then Me.StopAudio()

        '사전 점검
        If System.IO.File.Exists(Filename) = False Then Throw New Exception(mCommon.rm.GetString("AudioPlayer.FileNotFound"))

        Dim StreamStatus As InternalStreamStatus = Nothing
        Dim AudioType As InternalStreamStatus.AudioFormat_define

        Try
            ' Upper-casing makes the extension match case-insensitive.
            Dim ext As String = mFileString.GetFileExtension(Filename).ToUpperInvariant

            Select Case ext
                Case "WAV"
                    Dim wStream As New WavReaderStream(Filename, StartTime, DurationTime)
                    AudioType = New InternalStreamStatus.AudioFormat_define(InternalStreamStatus.AudioFormat_define.TypeOFAudioStream_Enum.WAVE, wStream.Format, Nothing)
                    StreamStatus = New InternalStreamStatus(Filename, wStream, AudioType)
                Case "FLAC", "MP3", "M4A", "AAC", "APE"
                    Dim wStream As New BassStream(Filename, StartTime, DurationTime)
                    AudioType = New InternalStreamStatus.AudioFormat_define(InternalStreamStatus.AudioFormat_define.TypeOFAudioStream_Enum.WAVE, wStream.Format, Nothing)
                    StreamStatus = New InternalStreamStatus(Filename, wStream, AudioType)
                Case "DSF", "DFF", "DSD_TEST"
                    ' DoP passes its format in the third argument and leaves the PCM format
                    ' Nothing. DSD-to-PCM passes a PCM format like the other branches. A DSD_TEST pattern
                    ' always plays as DoP.
                    If mCommon.cConfig.Values.DSDPlaybackMethod = Config.DSDPlaybackMethodEnum.DoP Or ext = "DSD_TEST" Then
                        Dim DOPStream As New DOPStream(Filename)
                        AudioType = New InternalStreamStatus.AudioFormat_define(InternalStreamStatus.AudioFormat_define.TypeOFAudioStream_Enum.DoP, Nothing, DOPStream.Format)
                        StreamStatus = New InternalStreamStatus(Filename, DOPStream, AudioType)
                    Else
                        Dim PCMConvStream As New DOP2PCMStream(Filename)
                        AudioType = New InternalStreamStatus.AudioFormat_define(InternalStreamStatus.AudioFormat_define.TypeOFAudioStream_Enum.DSD2PCM, PCMConvStream.Format, Nothing)
                        StreamStatus = New InternalStreamStatus(Filename, PCMConvStream, AudioType)
                    End If
                ' This branch only parses the cue sheet and the matching .flac file's metadata and
                ' prints the track list to debug output. It creates no audio stream.
                Case "QUE"
                    Dim FullFileName As String = Filename
                    'Cue Parsing 테스크
                    Dim cParser As New CueSheetParser(FullFileName)
                    For i As Integer = 0 To cParser.Comments.Length - 1
                        Debug.Print(cParser.Comments(i))
                    Next
                    Debug.Print(cParser.MatchComment("date"))
                    Debug.Print(cParser.CalculateCDDBdiscID)

                    Dim flacMetaReader As New FlacBasicFormatReader
                    flacMetaReader.ReadMetadata(System.IO.Path.ChangeExtension(FullFileName, ".flac"))

                    Dim FilenameList As List(Of CueSheetParser.TalvirenCueSheetItem_type)
                    FilenameList = cParser.GetTalvirenCueSheetResult(flacMetaReader.Duration)

                    For i As Integer = 0 To cParser.Tracks.Count - 1
                        Debug.Print(FilenameList.Item(i).Title)
                        Debug.Print(FilenameList.Item(i).StartTime)
                        Debug.Print(FilenameList.Item(i).LastTime)
                        Debug.Print(FilenameList.Item(i).Duration)
                        Debug.Print("")
                    Next
                Case Else
                    Throw New NotSupportedException(mCommon.rm.GetString("AudioPlayer.NotSupportedFileFormat"))
            End Select

        Catch ex As Exception
            ' Any failure while building the stream, including the NotSupportedException for an
            ' unknown extension, is rethrown as NotSupportedException with the inner message
            ' appended.
            Throw New NotSupportedException(mCommon.rm.GetString("AudioPlayer.NotSupportedFileFormat") & vbNewLine & ex.Message)
        End Try


        '도입

        BufferDescription = New SoundBufferDescription
        Dim WavePCMformat As NAudio.Wave.WaveFormat = StreamStatus.PCMFormat
        BufferDescription.Format = New SharpDX.Multimedia.WaveFormat(WavePCMformat.SampleRate, WavePCMformat.BitsPerSample, WavePCMformat.Channels)
        ' ControlPositionNotify is required for SetNotificationPositions. GetCurrentPosition2
        ' gives the accurate play cursor. Global keeps the buffer audible when another application
        ' has focus.
        BufferDescription.Flags = BufferFlags.ControlPositionNotify Or BufferFlags.GetCurrentPosition2 Or BufferFlags.Global
        ' The byte count is half a second of the stream's PCM data, for example 88200 bytes at
        ' 176400 bytes per second.
        BufferDescription.BufferBytes = bufferTimeInSec * WavePCMformat.AverageBytesPerSecond
        WavePCMformat = Nothing

        Try
            Me.SecondaryBuffer = New SecondarySoundBuffer(Me.ds, Me.BufferDescription)
        Catch ex As Exception
            ' A format the device rejects surfaces here as an unsupported file format.
            Throw New NotSupportedException(mCommon.rm.GetString("AudioPlayer.NotSupportedFileFormat"))
        End Try

        Dim NotifyFirstFilled As New NotificationPosition
        With NotifyFirstFilled
            ' With an 88200-byte buffer the offsets are 44101 and 88199. The first fires once the
            ' cursor has entered the second half, meaning half 0 may be rewritten. The second
            ' fires just before the cursor wraps, meaning half 1 may be rewritten.
            .Offset = Me.BufferDescription.BufferBytes / 2 + 1
            .WaitHandle = New Threading.AutoResetEvent(False)
        End With
        Me.BufferFillNotifications(0) = NotifyFirstFilled
        Dim NotifySecondFilled As New NotificationPosition
        With NotifySecondFilled
            .Offset = Me.BufferDescription.BufferBytes - 1
            .WaitHandle = New Threading.AutoResetEvent(False)
        End With
        Me.BufferFillNotifications(1) = NotifySecondFilled

        Me.SecondaryBuffer.SetNotificationPositions(BufferFillNotifications)

        ' An upper bound of half minus 1 gives exactly half the buffer in bytes, for example
        ' 44100.
        Me.HalfBufferBytesArr = New Byte(Me.BufferDescription.BufferBytes / 2 - 1) {}
        Debug.Print("Half 버퍼 크기: {0} bytes:", Me.HalfBufferBytesArr.Count)


        ' The reader is built only when absent. An Open after StopAudio therefore builds one sized
        ' for the new format, while an Open with no play thread keeps the existing reader after
        ' Clear.
        If Me.AudioBufferAsync Is Nothing Then
            ' The reader's block size equals HalfBufferBytesArr, for example 176400 * 0.5 / 2 =
            ' 44100 bytes, so each GetBufferContent call fills one half.
            Dim HalfBufferBytes As Integer = (StreamStatus.PCMFormat.AverageBytesPerSecond * bufferTimeInSec / 2) '0.25초 데이타
            Dim MaxBufferFillCount As Integer = Me.TotalBufferTimeInSec / 0.25F
            Me.AudioBufferAsync = New AudioBufferAsyncReader(HalfBufferBytes, MaxBufferFillCount)
        Else
            Me.AudioBufferAsync.Clear()
        End If
        ' The play thread reads fsCurrent, so PlayAudio must follow this Open.
        Me.AudioBufferAsync.fsCurrent = StreamStatus

    End Sub

    Public Sub Open(TrackInfo As UPnPDIDL_Lite.ContainerItem) Implements iAudioPlayer.Open
        Throw New NotSupportedException("Not Supperted network file OPEN.")
    End Sub

    ''' <summary>
    ''' Toggles between Running and Paused and ignores Stopped. DirectSound's Stop keeps the play
    ''' cursor, so Play resumes from the same point. While paused, the play thread polls instead of
    ''' refilling.
    ''' </summary>
    Public Sub PauseAudio() Implements iAudioPlayer.PauseAudio
        If Me.PlaybackState = AudioStateFlags.Running Then
            Me.PlaybackState = AudioStateFlags.Paused
            Me.SecondaryBuffer.Stop()
        ElseIf Me.PlaybackState = AudioStateFlags.Paused Then
            Me.PlaybackState = AudioStateFlags.Running
            Me.SecondaryBuffer.Play(0, PlayFlags.Looping)
        Else
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Starts a new play thread each call and busy-waits, without sleeping, until that thread sets
    ''' playThreadLoopBegin. It returns before the start-up fill has finished.
    ''' </summary>
    Public Sub PlayAudio() Implements iAudioPlayer.PlayAudio
        Me.playThread = New System.Threading.Thread(AddressOf PlayThreadSub)
        Me.playThread.Priority = Threading.ThreadPriority.Highest
        Me.playThreadLoopBegin = False
        Me.playThread.Start()
        Do Until Me.playThreadLoopBegin = True
        Loop
    End Sub

    Public Sub StopAudio() Implements iAudioPlayer.StopAudio
        '쓰레드 종료
        On Error Resume Next
        Me.CloseThread()
        Me.CloseStream()
    End Sub

    ''' <summary>
    ''' Writes half a buffer of zeros into the half chosen by the parity of BufferIndex.
    ''' </summary>
    Private Sub FillDeviceBufferWithBlank(BufferIndex As Integer)
        Array.Clear(Me.HalfBufferBytesArr, 0, Me.HalfBufferBytesArr.Length)
        If BufferIndex Mod 2 = 0 Then
            Me.SecondaryBuffer.Write(Of Byte)(Me.HalfBufferBytesArr, 0, LockFlags.None)
        Else
            Me.SecondaryBuffer.Write(Of Byte)(Me.HalfBufferBytesArr, Me.BufferDescription.BufferBytes / 2, LockFlags.None)
        End If
    End Sub

    ''' <summary>
    ''' The array is zeroed first, so a short read from the reader leaves silence in the rest of the
    ''' half. The reader reports in bLastBufferPlaying, and the play loop treats True as the end of
    ''' fsCurrent.
    ''' </summary>
    Private Sub FillDeviceBuffer(BufferIndex As Integer, ByRef bLastBufferPlaying As Boolean)
        Array.Clear(Me.HalfBufferBytesArr, 0, Me.HalfBufferBytesArr.Length)

        ' Same lock as PreLoad's SetNextStreamStatus, so a next stream is never queued during a
        ' read.
        SyncLock Me.AudioBufferAsync
            Me.AudioBufferAsync.GetBufferContent(Me.HalfBufferBytesArr, bLastBufferPlaying)
        End SyncLock

        ' An even index writes at offset 0 and an odd index at the middle of the buffer. This
        ' matches the notification entry the thread just waited on.
        If BufferIndex Mod 2 = 0 Then
            Me.SecondaryBuffer.Write(Of Byte)(Me.HalfBufferBytesArr, 0, LockFlags.None)
        Else
            Me.SecondaryBuffer.Write(Of Byte)(Me.HalfBufferBytesArr, Me.BufferDescription.BufferBytes / 2, LockFlags.None)
        End If
    End Sub
    Private PlayThreadSubErrorString As String
    ''' <summary>
    ''' Runs on the play thread from PlayAudio to stream end or CloseThread. It primes both halves,
    ''' starts looping playback, and then refills whichever half just finished until the state
    ''' becomes Stopped.
    ''' </summary>
    Public Sub PlayThreadSub()
        Me.b다음곡이있으나_장치초기화를_위해_중지됨 = False
        Me.PlayThreadSubErrorString = ""
        Dim LastByteRemain As Boolean
        Dim bStartUpLastByte As Boolean = False
        Me.PlaybackState = AudioStateFlags.Running
        Me.FastThreadStop = False
        ' Set before the start-up fill, so PlayAudio returns without waiting for the first data.
        Me.playThreadLoopBegin = True
        Dim bNotified As Boolean
        Debug.Print("DirectSound: PlayThread Start")
        Try
            Me.NotifyEventNo = 0
            ''재생 시작전 데이타 확보 대기
            Me.AudioBufferAsync.StartUpFillBufferWork()

            ''재생 시작전 버퍼 채우기 (2번)
            Me.FillDeviceBuffer(Me.NotifyEventNo Mod 2, LastByteRemain)
            Me.NotifyEventNo += 1
            ''이미 1차로 재생 완료되고 남은 데이타 재생 시도
            ' A stream that ends in either start-up half still plays; the loop below ends it after
            ' its first refill, as it ends any other stream.
            If LastByteRemain = True Then
                bStartUpLastByte = True
                Debug.Print("DirectSound: 전체 스트림 재생 완료됨.")
            End If

            Me.FillDeviceBuffer(Me.NotifyEventNo Mod 2, LastByteRemain)
            Me.NotifyEventNo += 1
            If LastByteRemain = True Then bStartUpLastByte = True
            ' Playback starts only once both halves hold data. Looping makes the cursor wrap and
            ' keeps firing both notifications.
            Me.SecondaryBuffer.Play(0, PlayFlags.Looping)
        Catch ex As System.Threading.ThreadAbortException

        Catch ex As Exception

            ' A start-up failure marks the player Stopped, releases PlayAudio's wait, and raises
            ' FatalError on the play thread.
            Debug.Print("DirectSound: PlayThreadSub 오류" & ex.Message)
            Dim b As Boolean = False
            PlayThreadSubErrorString = ex.Message
            Me.PlaybackState = AudioStateFlags.Stopped
            Me.playThreadLoopBegin = True
            RaiseEvent FatalError(ex.Message)
            Exit Sub
        End Try

        '데이타 제공 대기
        Do
            '***********************************************************************
            If Me.FastThreadStop = True Then
                Exit Do
            End If

            If Me.PlaybackState = AudioStateFlags.Paused Then
                ' The buffer is stopped while paused, so no notifications arrive. The thread
                ' sleeps 1 ms per pass instead of waiting on them.
                System.Threading.Thread.Sleep(1)
                Continue Do
            End If

            ' Waits up to 500 ms for the half that just finished. If the wait times out and the
            ' player is not paused, the loop still refills that half, so a missed notification
            ' cannot stall playback.
            bNotified = Me.BufferFillNotifications(Me.NotifyEventNo Mod 2).WaitHandle.WaitOne(500)
            If Me.FastThreadStop = True Then
                Exit Do
            End If
            If bNotified = False Then
                Debug.Print("버퍼 채우기 시간 초과")
                If Me.PlaybackState = AudioStateFlags.Paused Then
                    Continue Do
                End If
            End If
            If Me.FastThreadStop = True Then
                Exit Do
            End If
            ' CloseThread sets Stopped, which abandons the refill.
            If Me.PlaybackState = AudioStateFlags.Stopped Then '강제 스톱
                Exit Do
            End If
            ' The full count is passed, and FillDeviceBuffer uses only its parity.
            Me.FillDeviceBuffer(Me.NotifyEventNo, LastByteRemain)
            Me.NotifyEventNo += 1

            ' Stream end came either from this refill or from a start-up half, and
            ' bStartUpLastByte is consumed once.
            If LastByteRemain = True Or bStartUpLastByte = True Then
                bStartUpLastByte = False
                ' With a next stream queued, SongEnd is raised first, because it reads fsNext, and
                ' then the reader switches streams. Example: NotifyEventNo 37 becomes 1, so half 1
                ' is still written next.
                If Me.AudioBufferAsync.fsNext IsNot Nothing Then
                    Me.RaiseSongEndEvent(Me.AudioBufferAsync.fsNext.AudioFilename)
                    Me.AudioBufferAsync.fsCloseAndSwitch()
                    Me.NotifyEventNo = Me.NotifyEventNo Mod 2
                    Debug.Print("다음곡으로 전환됨")
                    Continue Do
                Else
                    ' With no next stream, the mismatch flag makes the thread raise SongEnd with
                    ' an empty name before stopping.
                    If Me.b다음곡이있으나_장치초기화를_위해_중지됨 Then
                        Debug.Print("다음 곡이 있으나 장치 초기화 이후 재생될 필요가 있음")
                        bNotified = False
                        RaiseEvent SongEnd("")
                        Me.b다음곡이있으나_장치초기화를_위해_중지됨 = False
                    End If
                    Me.PlaybackState = AudioStateFlags.Stopped
                End If
            End If
        Loop Until Me.PlaybackState = AudioStateFlags.Stopped
        Debug.Print("PlayTread Ending")

        ' On a natural end, the last half was written as the cursor entered the other half, so
        ' waiting 500 ms, two half-buffers, lets both play before the buffer is stopped.
        If FastThreadStop = False Then System.Threading.Thread.Sleep(latencyMilliseconds * 2)
        Me.NotifyEventNo += 10
        ' Stops the device buffer once both remaining halves have had time to play, or at once
        ' after a fast stop.
        Me.SecondaryBuffer.Stop()
        Me.playThreadLoopBegin = False
        ' Gives the reader up to 1000 ms to report ReadFinish before the thread exits.
        Me.cTimer.Reset()
        Me.cTimer.Start()
        Do
            System.Threading.Thread.Sleep(1)
        Loop Until Me.AudioBufferAsync.ReadFinish = True Or Me.cTimer.ElapsedMilliseconds > 1000

    End Sub

    ''' <summary>
    ''' Sets Stopped and FastThreadStop so the loop exits at its next check, then joins for up to 1
    ''' s. If the join times out, it aborts the thread and swallows any abort error. playThread is
    ''' cleared either way, so Open no longer calls StopAudio.
    ''' </summary>
    Private Sub CloseThread()
        If Me.playThread IsNot Nothing Then
            Me.PlaybackState = AudioStateFlags.Stopped
            Me.FastThreadStop = True
            Debug.Print("JOIN Request")
            If Me.playThread.Join(1000) = False Then
                Debug.Print("오디오 재생 쓰레드 강제 종료 시도")
                Try
                    Me.playThread.Abort()
                Catch ex As Exception
                    Debug.Print("오디오 재생 쓰레드 강제 종료시 오류 발생")
                End Try
            End If
            Debug.Print("JOIN Completed")
            Me.playThread = Nothing
        End If
    End Sub


#Region "Network Interface define"
    ''' <summary>
    ''' Always True: local playback has no network link to check.
    ''' </summary>
    Public Function NetworkCheckLive() As Boolean Implements iAudioPlayer.NetworkCheckLive
        Return True
    End Function

    Public Sub NetworkSendAlbumnInfo(ImageFilename As String, Artist As String, Title As String, SongTitle As String) Implements iAudioPlayer.NetworkSendAlbumnInfo

    End Sub

    Public Sub SetNetworkDevice(ByRef UPnPRender As UPnPRootDevice, HttpServerPrefix As String) Implements iAudioPlayer.SetNetworkDevice

    End Sub
#End Region

    ''' <summary>
    ''' Always True, so callers may use PreLoad to queue the next track.
    ''' </summary>
    Public ReadOnly Property CanPreLoad As Boolean Implements iAudioPlayer.CanPreLoad
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Opens the next file the same way Open does and queues it only if its PCM format string
    ''' equals that of fsCurrent, which must be set. A failed open is swallowed and queues nothing.
    ''' A mismatch sets the flag that makes the play thread stop with SongEnd("") at stream end.
    ''' </summary>
    Public Sub PreLoad(filename As String, StartTime As Double, DurationTime As Double) Implements iAudioPlayer.PreLoad
        Dim StreamStatus As New InternalStreamStatus

        Try
            Dim ext As String = mFileString.GetFileExtension(filename).ToUpperInvariant

            Select Case ext
                Case "WAV"
                    Dim wStream As New WavReaderStream(filename, StartTime, DurationTime)
                    '파일명/스트림/포맷설정
                    StreamStatus.AudioFilename = filename
                    StreamStatus.AudioStream = wStream
                    StreamStatus.AudioFormat = New InternalStreamStatus.AudioFormat_define(InternalStreamStatus.AudioFormat_define.TypeOFAudioStream_Enum.WAVE, wStream.Format, Nothing)
                Case "FLAC", "MP3", "M4A", "AAC", "APE"
                    Dim wStream As New BassStream(filename, StartTime, DurationTime)
                    StreamStatus.AudioFilename = filename
                    StreamStatus.AudioStream = wStream
                    StreamStatus.AudioFormat = New InternalStreamStatus.AudioFormat_define(InternalStreamStatus.AudioFormat_define.TypeOFAudioStream_Enum.WAVE, wStream.Format, Nothing)
                Case "DSF", "DFF", "DSD_TEST"
                    If mCommon.cConfig.Values.DSDPlaybackMethod = Config.DSDPlaybackMethodEnum.DoP Or ext = "DSD_TEST" Then
                        Dim DOPStream As New DOPStream(filename)
                        StreamStatus.AudioFilename = filename
                        StreamStatus.AudioStream = DOPStream
                        StreamStatus.AudioFormat = New InternalStreamStatus.AudioFormat_define(InternalStreamStatus.AudioFormat_define.TypeOFAudioStream_Enum.DoP, Nothing, DOPStream.Format)
                    Else
                        Dim PCMConvStream As New DOP2PCMStream(filename)
                        StreamStatus.AudioFilename = filename
                        StreamStatus.AudioStream = PCMConvStream
                        StreamStatus.AudioFormat = New InternalStreamStatus.AudioFormat_define(InternalStreamStatus.AudioFormat_define.TypeOFAudioStream_Enum.DSD2PCM, PCMConvStream.Format, Nothing)
                    End If
                Case Else
                    Throw New NotSupportedException(mCommon.rm.GetString("AudioPlayer.NotSupportedFileFormat"))
            End Select

        Catch ex As Exception
            Dim b As Boolean = False
            ' Releases whatever reader the failed branch had already attached.
            StreamStatus.Close()
            StreamStatus = Nothing
            Exit Sub
        End Try

        '파일 포맷 체크
        If StreamStatus.PCMFormatToString <> Me.AudioBufferAsync.fsCurrent.PCMFormatToString Then
            Me.b다음곡이있으나_장치초기화를_위해_중지됨 = True
            Dim bb As Boolean = False
        End If

        If Me.b다음곡이있으나_장치초기화를_위해_중지됨 Then
            StreamStatus.Close()
            StreamStatus = Nothing
        Else
            ' Same lock as FillDeviceBuffer, so the play thread never reads while fsNext changes.
            SyncLock Me.AudioBufferAsync
                Me.AudioBufferAsync.SetNextStreamStatus(StreamStatus)
            End SyncLock
            Debug.Print("다음 곡에 대한 스트림 처리가 완료됨:" & filename)
            Dim b As Boolean = False
        End If
    End Sub

    ''' <summary>
    ''' Closes and clears both the current and the next stream. It does nothing when no reader
    ''' exists.
    ''' </summary>
    Public Sub CancelPreLoad() Implements iAudioPlayer.CancelPreLoad
        If Me.AudioBufferAsync Is Nothing Then Exit Sub
        If Me.AudioBufferAsync.fsCurrent IsNot Nothing Then
            Me.AudioBufferAsync.fsCurrent.Close()
            Me.AudioBufferAsync.fsCurrent = Nothing
        End If
        If Me.AudioBufferAsync.fsNext IsNot Nothing Then
            Me.AudioBufferAsync.fsNext.Close()
            Me.AudioBufferAsync.fsNext = Nothing
        End If
        Dim b As Boolean = False
    End Sub

    ''' <summary>
    ''' Empty string when nothing is queued or no reader exists.
    ''' </summary>
    Public ReadOnly Property PreLoadFilename As String Implements iAudioPlayer.PreLoadFilename
        Get
            If Me.AudioBufferAsync Is Nothing Then Return ""
            If Me.AudioBufferAsync.fsNext IsNot Nothing Then
                Return Me.AudioBufferAsync.fsNext.AudioFilename
            End If
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' True only while Running, so Paused and Stopped both give False.
    ''' </summary>
    Public ReadOnly Property Playing As Boolean Implements iAudioPlayer.Playing
        Get
            Return (Me.PlaybackState = AudioStateFlags.Running)
        End Get
    End Property
    Public ReadOnly Property Stopped As Boolean Implements iAudioPlayer.Stopped
        Get
            Return (Me.PlaybackState = AudioStateFlags.Stopped)
        End Get
    End Property

    Public ReadOnly Property Paused As Boolean Implements iAudioPlayer.Paused
        Get
            Return (Me.PlaybackState = AudioStateFlags.Paused)
        End Get
    End Property

    Public ReadOnly Property State As AudioStateFlags Implements iAudioPlayer.State
        Get
            Return Me.PlaybackState
        End Get
    End Property

    ''' <summary>
    ''' Example: 24-bit at 96000 Hz from a DoP stream gives "24bit 96kHz - DoP". 44100 Hz prints as
    ''' 44.1 in the current culture's number format.
    ''' </summary>
    Public ReadOnly Property PlayFileFormattedString As String Implements iAudioPlayer.PlayFileFormattedString
        Get
            If Me.AudioBufferAsync Is Nothing Then Return ""
            If Me.AudioBufferAsync.fsCurrent Is Nothing Then Return ""
            Dim FileTypeStr As String = ""
            If Me.AudioBufferAsync.fsCurrent IsNot Nothing Then
                Select Case Me.AudioBufferAsync.fsCurrent.AudioFormat.TypeOFAudioStream
                    Case InternalStreamStatus.AudioFormat_define.TypeOFAudioStream_Enum.WAVE
                        FileTypeStr = "- PCM"
                    Case InternalStreamStatus.AudioFormat_define.TypeOFAudioStream_Enum.DoP
                        FileTypeStr = "- DoP"
                    Case InternalStreamStatus.AudioFormat_define.TypeOFAudioStream_Enum.DSD2PCM
                        FileTypeStr = "- DSD to PCM"
                End Select
            End If
            Return String.Format("{0}bit {1:G}kHz {2}", Me.AudioBufferAsync.fsCurrent.PCMFormat.BitsPerSample, Me.AudioBufferAsync.fsCurrent.PCMFormat.SampleRate / 1000, FileTypeStr)
        End Get
    End Property
    Public ReadOnly Property TypeOfPlayer As TypeOfAudioPlayer Implements iAudioPlayer.TypeOfPlayer
        Get
            Return TypeOfAudioPlayer.DirectSound
        End Get
    End Property

    Public ReadOnly Property canMemoryPlay As Boolean Implements iAudioPlayer.canMemoryPlay
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Clears and drops the reader, then disposes the device buffer. CloseThread must come first,
    ''' because the play thread uses both.
    ''' </summary>
    Private Sub CloseStream()
        If Me.AudioBufferAsync IsNot Nothing Then
            Me.AudioBufferAsync.Clear()
            Me.AudioBufferAsync = Nothing
        End If
        If Me.SecondaryBuffer IsNot Nothing Then
            Me.SecondaryBuffer.Dispose()
            Me.SecondaryBuffer = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Disposes the DirectSound device and logs any failure. The field is cleared even when Dispose
    ''' throws.
    ''' </summary>
    Private Sub CloseDevice()
        If Me.ds IsNot Nothing Then
            Try
                Me.ds.Dispose()
            Catch ex As Exception
                Debug.Print("Direct Sound 디바이스 닫기 오류:" & ex.Message)
            Finally
                Me.ds = Nothing
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Errors are ignored so each step runs. The thread and stream are closed before the device.
    ''' The later CloseStream and the ds check find objects already released, so they do nothing.
    ''' </summary>
    Public Sub Closing() Implements IDisposable.Dispose, iAudioPlayer.Closing
        On Error Resume Next
        Me.StopAudio()
        Me.CloseDevice()
        Me.CloseStream()
        If Me.ds IsNot Nothing Then
            Me.ds.Dispose()
            Me.ds = Nothing
        End If
        Me.cTimer = Nothing
    End Sub
    ''' <summary>
    ''' Opens the default DirectSound device and wraps a failure in ApplicationException.
    ''' SetCooperativeLevel, here at Priority level with the main form's window handle, must succeed
    ''' before the device's buffers can play.
    ''' </summary>
    Public Sub New()
        Try
            Me.ds = New DirectSound()

        Catch ex As Exception
            Throw New ApplicationException(mCommon.rm.GetString("AudioPlayer.SoundDeviceNotFound") & vbNewLine & "Error Code:" & ex.Message)
        End Try
        Me.ds.SetCooperativeLevel(frmUPnPNetworkPlayer.Handle, CooperativeLevel.Priority)

        ' A new player starts Stopped, so PauseAudio ignores it and Playing is False.
        Me.PlaybackState = AudioStateFlags.Stopped

    End Sub

    ''' <summary>
    ''' A network file goes through BASS whatever its type: BassStream reads the URL as it reads a
    ''' file. The device buffer is then set up as Open(Filename, ...) does.
    ''' </summary>
    Public Overridable Sub Open(URI As Uri, AudioFileType As UPnPCommon.AudioFilenameExtension_Enum) Implements iAudioPlayer.Open
        If Me.playThread IsNot Nothing Then Me.StopAudio()
        Dim StreamStatus As InternalStreamStatus
        Try
            Dim wStream As New BassStream(URI.OriginalString, 0, 0)
            Dim AudioType As New InternalStreamStatus.AudioFormat_define(InternalStreamStatus.AudioFormat_define.TypeOFAudioStream_Enum.WAVE, wStream.Format, Nothing)
            StreamStatus = New InternalStreamStatus(URI.OriginalString, wStream, AudioType)
        Catch ex As Exception
            Throw New NotSupportedException(mCommon.rm.GetString("AudioPlayer.NotSupportedFileFormat") & vbNewLine & ex.Message)
        End Try

        BufferDescription = New SoundBufferDescription
        Dim WavePCMformat As NAudio.Wave.WaveFormat = StreamStatus.PCMFormat
        BufferDescription.Format = New SharpDX.Multimedia.WaveFormat(WavePCMformat.SampleRate, WavePCMformat.BitsPerSample, WavePCMformat.Channels)
        BufferDescription.Flags = BufferFlags.ControlPositionNotify Or BufferFlags.GetCurrentPosition2 Or BufferFlags.Global
        BufferDescription.BufferBytes = bufferTimeInSec * WavePCMformat.AverageBytesPerSecond
        ' Unlike the file Open, a buffer-creation failure here propagates unchanged.
        Me.SecondaryBuffer = New SecondarySoundBuffer(Me.ds, Me.BufferDescription)

        Dim NotifyFirstFilled As New NotificationPosition
        NotifyFirstFilled.Offset = Me.BufferDescription.BufferBytes / 2 + 1
        NotifyFirstFilled.WaitHandle = New Threading.AutoResetEvent(False)
        Me.BufferFillNotifications(0) = NotifyFirstFilled
        Dim NotifySecondFilled As New NotificationPosition
        NotifySecondFilled.Offset = Me.BufferDescription.BufferBytes - 1
        NotifySecondFilled.WaitHandle = New Threading.AutoResetEvent(False)
        Me.BufferFillNotifications(1) = NotifySecondFilled
        Me.SecondaryBuffer.SetNotificationPositions(BufferFillNotifications)
        Me.HalfBufferBytesArr = New Byte(Me.BufferDescription.BufferBytes / 2 - 1) {}

        If Me.AudioBufferAsync Is Nothing Then
            ' Same sizing as the file Open: half-buffer blocks, with 3 / 0.25 = 12 of them
            ' allowed.
            Me.AudioBufferAsync = New AudioBufferAsyncReader(StreamStatus.PCMFormat.AverageBytesPerSecond * bufferTimeInSec / 2, Me.TotalBufferTimeInSec / 0.25F)
        Else
            Me.AudioBufferAsync.Clear()
        End If
        Me.AudioBufferAsync.fsCurrent = StreamStatus
    End Sub

    ''' <summary>
    ''' Like PreLoad(filename, ...), with BassStream reading the URL. A failed open preloads nothing.
    ''' </summary>
    Public Overridable Sub PreLoad(URI As Uri, AudioFileType As UPnPCommon.AudioFilenameExtension_Enum) Implements iAudioPlayer.PreLoad
        Dim StreamStatus As InternalStreamStatus
        Try
            Dim wStream As New BassStream(URI.OriginalString, 0, 0)
            Dim AudioType As New InternalStreamStatus.AudioFormat_define(InternalStreamStatus.AudioFormat_define.TypeOFAudioStream_Enum.WAVE, wStream.Format, Nothing)
            StreamStatus = New InternalStreamStatus(URI.OriginalString, wStream, AudioType)
        Catch ex As Exception
            Exit Sub
        End Try
        ' fsCurrent must be set. A mismatch closes the new stream and sets the flag, so playback
        ' stops at the current stream's end.
        If StreamStatus.PCMFormatToString <> Me.AudioBufferAsync.fsCurrent.PCMFormatToString Then
            Me.b다음곡이있으나_장치초기화를_위해_중지됨 = True
            StreamStatus.Close()
        Else
            SyncLock Me.AudioBufferAsync
                Me.AudioBufferAsync.SetNextStreamStatus(StreamStatus)
            End SyncLock
        End If
    End Sub

    Public ReadOnly Property GetCurrentPlayingFilename As String Implements iAudioPlayer.GetCurrentPlayingFilename
        Get
            ' Returns Nothing rather than an empty string when no stream is open.
            If Me.AudioBufferAsync Is Nothing Then Return Nothing
            If Me.AudioBufferAsync.fsCurrent Is Nothing Then Return Nothing
            Return Me.AudioBufferAsync.fsCurrent.AudioFilename
        End Get
    End Property

    Public Overridable Sub PreLoad(TrackInfo As UPnPDIDL_Lite.ContainerItem) Implements iAudioPlayer.PreLoad
        ' Preloading by UPnP item is not supported and always throws.
        Throw New NotSupportedException("Not support network file preload function.")
    End Sub

End Class
