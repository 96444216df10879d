''' <summary>
''' Reads the local player's streams ahead of playback, in chunks of a fixed size, on its own thread.
''' fsCurrent is read first; once it has ended, reading goes on with fsNext, so the device gets the
''' next track without a gap. The reader thread runs until the chunks fill up or nothing is left
''' to read; GetBufferContent starts it again. The player locks this object around GetBufferContent
''' and SetNextStreamStatus; the reader holds the same lock while it reads a chunk.
''' </summary>
Public Class AudioBufferAsyncReader
    Public fsCurrent As InternalStreamStatus
    Public fsNext As InternalStreamStatus
    ''' <summary>
    ''' True while the reader thread is not running.
    ''' </summary>
    Public ReadFinish As Boolean = True

    Private Class BufferChunk
        Public Data As Byte()
        Public Count As Integer
        Public Source As InternalStreamStatus
        ''' <summary>
        ''' The stream ended with this chunk.
        ''' </summary>
        Public bLast As Boolean
    End Class

    Private ChunkBytes As Integer
    Private MaxChunkCount As Integer
    Private Chunks As New Queue(Of BufferChunk)
    ''' <summary>
    ''' Bytes of the oldest chunk already handed out.
    ''' </summary>
    Private ChunkReadOffset As Integer = 0
    Private bCurrentReadEnd As Boolean = False
    Private bNextReadEnd As Boolean = False
    Private ReadThread As Threading.Thread

    Public Sub New(HalfBufferBytes As Integer, MaxBufferFillCount As Integer)
        Me.ChunkBytes = HalfBufferBytes
        Me.MaxChunkCount = MaxBufferFillCount
    End Sub

    ''' <summary>
    ''' Starts reading and waits until the chunks are full or the streams have ended.
    ''' </summary>
    Public Sub StartUpFillBufferWork()
        Me.StartReading()
        Me.ReadThread.Join()
    End Sub

    Private Sub StartReading()
        SyncLock Me
            If Me.ReadFinish = False Then Exit Sub
            Me.ReadFinish = False
            Me.ReadThread = New Threading.Thread(AddressOf ReadThreadSub)
            Me.ReadThread.IsBackground = True
            Me.ReadThread.Start()
        End SyncLock
    End Sub

    Private Sub ReadThreadSub()
        Do
            SyncLock Me
                Dim Source As InternalStreamStatus = Nothing
                If Me.bCurrentReadEnd = False Then
                    Source = Me.fsCurrent
                ElseIf Me.bNextReadEnd = False Then
                    Source = Me.fsNext
                End If
                If Source Is Nothing OrElse Me.Chunks.Count >= Me.MaxChunkCount Then
                    Me.ReadFinish = True
                    Exit Sub
                End If

                Dim Chunk As New BufferChunk With {.Data = New Byte(Me.ChunkBytes - 1) {}, .Source = Source}
                Dim ReadBytes As Integer
                Do
                    ' A stream closed under the reader (CancelPreLoad) reads as ended.
                    Try
                        ReadBytes = Source.AudioStream.Read(Chunk.Data, Chunk.Count, Me.ChunkBytes - Chunk.Count)
                    Catch ex As Exception
                        ReadBytes = 0
                    End Try
                    Chunk.Count += ReadBytes
                Loop Until ReadBytes = 0 Or Chunk.Count = Me.ChunkBytes
                If ReadBytes = 0 Then
                    Chunk.bLast = True
                    If Source Is Me.fsCurrent Then Me.bCurrentReadEnd = True Else Me.bNextReadEnd = True
                End If
                Me.Chunks.Enqueue(Chunk)
            End SyncLock
        Loop
    End Sub

    ''' <summary>
    ''' Fills Buffer from the chunks read so far, across chunk ends and on into fsNext's data.
    ''' bLastBufferPlaying is set when this buffer holds the end of fsCurrent. What is not filled
    ''' is left as it was.
    ''' </summary>
    Public Sub GetBufferContent(Buffer As Byte(), ByRef bLastBufferPlaying As Boolean)
        bLastBufferPlaying = False
        Dim Filled As Integer = 0
        SyncLock Me
            Do While Me.Chunks.Count > 0 AndAlso (Filled < Buffer.Length OrElse Me.Chunks.Peek.Count = 0)
                Dim Chunk As BufferChunk = Me.Chunks.Peek
                Dim CopyBytes As Integer = Math.Min(Chunk.Count - Me.ChunkReadOffset, Buffer.Length - Filled)
                Array.Copy(Chunk.Data, Me.ChunkReadOffset, Buffer, Filled, CopyBytes)
                Filled += CopyBytes
                Me.ChunkReadOffset += CopyBytes
                If Me.ChunkReadOffset = Chunk.Count Then
                    Me.Chunks.Dequeue()
                    Me.ChunkReadOffset = 0
                    If Chunk.bLast And Chunk.Source Is Me.fsCurrent Then bLastBufferPlaying = True
                End If
            Loop
        End SyncLock
        Me.StartReading()
    End Sub

    ''' <summary>
    ''' Attaches the preloaded track; it is read as soon as fsCurrent has ended.
    ''' </summary>
    Public Sub SetNextStreamStatus(NextStream As InternalStreamStatus)
        SyncLock Me
            If Me.fsNext IsNot Nothing Then Me.fsNext.Close()
            Me.fsNext = NextStream
            Me.bNextReadEnd = False
        End SyncLock
        Me.StartReading()
    End Sub

    ''' <summary>
    ''' Closes the ended track and makes the preloaded one current. Its chunks already read stay.
    ''' </summary>
    Public Sub fsCloseAndSwitch()
        SyncLock Me
            If Me.fsCurrent IsNot Nothing Then Me.fsCurrent.Close()
            Me.fsCurrent = Me.fsNext
            Me.fsNext = Nothing
            Me.bCurrentReadEnd = Me.bNextReadEnd
            Me.bNextReadEnd = False
        End SyncLock
        Me.StartReading()
    End Sub

    ''' <summary>
    ''' Closes both streams and drops what was read, so the reader can take a new fsCurrent.
    ''' </summary>
    Public Sub Clear()
        SyncLock Me
            If Me.fsCurrent IsNot Nothing Then Me.fsCurrent.Close()
            If Me.fsNext IsNot Nothing Then Me.fsNext.Close()
            Me.fsCurrent = Nothing
            Me.fsNext = Nothing
            Me.Chunks.Clear()
            Me.ChunkReadOffset = 0
            Me.bCurrentReadEnd = False
            Me.bNextReadEnd = False
        End SyncLock
    End Sub
End Class
