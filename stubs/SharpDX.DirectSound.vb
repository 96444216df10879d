' Stand-in for SharpDX.DirectSound and SharpDX.Multimedia.WaveFormat (Windows-only), with only the
' members that AudioPlayerDirectSound_Streamming calls. There is no sound device here, so a secondary
' buffer behaves as one that plays in real time: while playing, its play cursor moves at the buffer
' format's byte rate, wraps around the buffer, and signals each notification position as it passes
' it. When the environment variable JALRELIA_SOUND_CAPTURE names a file, every byte the cursor passes
' is appended to that file; nothing else is done with the sound.

Namespace Global.SharpDX.Multimedia
    Public Class WaveFormat
        Private ReadOnly SampleRate As Integer
        Friend ReadOnly BlockAlign As Integer

        Public Sub New(sampleRate As Integer, bitsPerSample As Integer, channels As Integer)
            Me.SampleRate = sampleRate
            Me.BlockAlign = (bitsPerSample \ 8) * channels
        End Sub

        Public ReadOnly Property AverageBytesPerSecond As Integer
            Get
                Return Me.SampleRate * Me.BlockAlign
            End Get
        End Property
    End Class
End Namespace

Namespace Global.SharpDX.DirectSound
    Public Enum CooperativeLevel
        Priority = 2
    End Enum

    <Flags>
    Public Enum BufferFlags
        ControlPositionNotify = &H100
        [Global] = &H8000
        GetCurrentPosition2 = &H10000
    End Enum

    Public Enum PlayFlags
        Looping = 1
    End Enum

    Public Enum LockFlags
        None = 0
    End Enum

    Public Structure NotificationPosition
        Public Offset As Integer
        Public WaitHandle As Threading.WaitHandle
    End Structure

    Public Class SoundBufferDescription
        Public Format As SharpDX.Multimedia.WaveFormat
        Public Flags As BufferFlags
        Public BufferBytes As Integer
    End Class

    Public Class DirectSoundBase
        ''' <summary>
        ''' Only this program plays on the stand-in device, so the level changes nothing.
        ''' </summary>
        Public Sub SetCooperativeLevel(windowHandle As IntPtr, level As CooperativeLevel)
        End Sub
    End Class

    Public Class DirectSound
        Inherits DirectSoundBase
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class SecondarySoundBuffer
        Implements IDisposable

        Private ReadOnly Format As SharpDX.Multimedia.WaveFormat
        Private ReadOnly BufferData As Byte()
        Private ReadOnly CaptureFilename As String = Environment.GetEnvironmentVariable("JALRELIA_SOUND_CAPTURE")
        Private Notifications As NotificationPosition() = {}
        ''' <summary>
        ''' Bytes the play cursor has passed since the buffer was made; the cursor is this modulo the buffer size.
        ''' </summary>
        Private PlayedBytes As Long = 0
        Private PlayStartBytes As Long
        Private ReadOnly PlayClock As New Stopwatch
        Private PlayThread As Threading.Thread
        Private bPlaying As Boolean = False

        Public Sub New(device As DirectSound, description As SoundBufferDescription)
            Me.Format = description.Format
            Me.BufferData = New Byte(description.BufferBytes - 1) {}
        End Sub

        Public Sub SetNotificationPositions(positions As NotificationPosition())
            SyncLock Me.BufferData
                Me.Notifications = positions
            End SyncLock
        End Sub

        ''' <summary>
        ''' Copies data into the buffer from bufferOffset on, going on at the start past the end.
        ''' </summary>
        Public Sub Write(Of T As Structure)(data As T(), bufferOffset As Integer, flags As LockFlags)
            Dim Bytes As Integer = Buffer.ByteLength(data)
            Dim FirstPart As Integer = Math.Min(Bytes, Me.BufferData.Length - bufferOffset)
            SyncLock Me.BufferData
                Buffer.BlockCopy(data, 0, Me.BufferData, bufferOffset, FirstPart)
                Buffer.BlockCopy(data, FirstPart, Me.BufferData, 0, Bytes - FirstPart)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Plays from the current cursor, looping over the buffer (Looping is the only play flag used).
        ''' </summary>
        Public Sub Play(priority As Integer, flags As PlayFlags)
            SyncLock Me.BufferData
                If Me.bPlaying Then Exit Sub
                Me.bPlaying = True
                Me.PlayStartBytes = Me.PlayedBytes
                Me.PlayClock.Restart()
            End SyncLock
            Me.PlayThread = New Threading.Thread(AddressOf PlayThreadSub)
            Me.PlayThread.IsBackground = True
            Me.PlayThread.Start()
        End Sub

        Public Sub [Stop]()
            SyncLock Me.BufferData
                If Not Me.bPlaying Then Exit Sub
                Me.MoveCursor()
                Me.bPlaying = False
                Me.PlayClock.Stop()
            End SyncLock
            Me.PlayThread.Join()
        End Sub

        Public Sub GetCurrentPosition(ByRef playCursor As Integer, ByRef writeCursor As Integer)
            SyncLock Me.BufferData
                Me.MoveCursor()
                playCursor = CInt(Me.PlayedBytes Mod Me.BufferData.Length)
            End SyncLock
            writeCursor = playCursor
        End Sub

        Private Sub PlayThreadSub()
            Do
                Threading.Thread.Sleep(5)
                SyncLock Me.BufferData
                    If Not Me.bPlaying Then Exit Do
                    Me.MoveCursor()
                End SyncLock
            Loop
        End Sub

        ''' <summary>
        ''' Moves the cursor to where the clock says it is, in whole sample frames; captures the bytes
        ''' it passes and signals the notification positions among them. Called with BufferData locked.
        ''' </summary>
        Private Sub MoveCursor()
            If Not Me.bPlaying Then Exit Sub
            Dim Frames As Long = CLng(Math.Floor(Me.PlayClock.Elapsed.TotalSeconds * Me.Format.AverageBytesPerSecond / Me.Format.BlockAlign))
            Dim NewPlayedBytes As Long = Me.PlayStartBytes + Frames * Me.Format.BlockAlign
            If NewPlayedBytes <= Me.PlayedBytes Then Exit Sub

            If Not String.IsNullOrEmpty(Me.CaptureFilename) Then
                Using Capture As New IO.FileStream(Me.CaptureFilename, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.ReadWrite)
                    For Pos As Long = Me.PlayedBytes To NewPlayedBytes - 1
                        Capture.WriteByte(Me.BufferData(CInt(Pos Mod Me.BufferData.Length)))
                    Next
                End Using
            End If
            For Each Notification As NotificationPosition In Me.Notifications
                ' The first byte at or after PlayedBytes that lies at Offset in the buffer.
                Dim Passed As Long = Me.PlayedBytes + ((Notification.Offset - Me.PlayedBytes) Mod Me.BufferData.Length + Me.BufferData.Length) Mod Me.BufferData.Length
                If Passed < NewPlayedBytes Then DirectCast(Notification.WaitHandle, Threading.EventWaitHandle).Set()
            Next
            Me.PlayedBytes = NewPlayedBytes
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Me.Stop()
        End Sub
    End Class
End Namespace
