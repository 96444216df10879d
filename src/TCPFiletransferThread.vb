' Sends one HTTP GET answer over a UPnPUserConnection on a thread of its own. Start opens the
' file, or a BassStreamToWAV stream when transcoding, and passes it to SendHTTPFile. SendHTTPFile
' writes a 200 or 206 header, streams the requested bytes in chunks, then closes the connection or
' sets it idle according to keep-alive. State goes from Idle to Running, then to Completed or
' ErrorStopped, and other threads stop a transfer through a cancel flag or Thread.Abort.
' TCPFileTransferThreadPoolManager creates transfers, prunes entries that are not Running, and
' stops running ones in two phases.
Imports System.IO, System.Net, System.Net.Sockets, System.Threading
Imports System.Text

Public Class TCPFiletransferThread
    ''' <summary>
    ''' Connection being answered; SendHTTPMessage and SendHTTPFile both SyncLock on it, so their
    ''' writes to one connection do not interleave.
    ''' </summary>
    Private sender As UPnPUserConnection
    Private Filepath As String
    Private ContentType As String
    Private bKeepAlive As Boolean = False
    Private bRangeRequest As Boolean = False
    ''' <summary>
    ''' Inclusive byte offsets, so a range of 100 to 199 sends 100 bytes.
    ''' </summary>
    Private RangeStartBytes As Int64
    Private RangeLastBytes As Int64
    Private TrackStartTime As Double = 0
    Private TrackDurationTime As Double = 0
    Private TCPThread As Thread
    ''' <summary>
    ''' Holds the exception message when SendHTTPFile stops on an error; ErrorReson returns it.
    ''' </summary>
    Public TCPThreadErrorReson As String
    Public Enum TCPThreadState_Enum
        Idle
        Running
        Completed
        ErrorStopped
    End Enum
    ''' <summary>
    ''' SendHTTPFile sets Running when it begins, and the pool manager treats any other value as a
    ''' finished transfer.
    ''' </summary>
    Private TCPThreadState As TCPThreadState_Enum
    ''' <summary>
    ''' Only AbortRequest sets it; the body loop checks it after each chunk and the closing wait
    ''' checks it every 50 ms.
    ''' </summary>
    Private bForceCancel As Boolean = False
    ''' <summary>
    ''' ErrorMessage supplies the status code and reason phrase after "HTTP/1.1 ". The body is
    ''' empty, and the connection is closed afterwards because SendHTTPMessage gets False.
    ''' </summary>
    Private Sub SendErrorMessage(ByRef sender As UPnPUserConnection, ErrorMessage As String)

        Dim ReplyMessage = ""
        ReplyMessage += "HTTP/1.1 " & ErrorMessage & vbCrLf
        ReplyMessage += "Date: " + Now.ToUniversalTime.ToString("r") + vbCrLf
        ReplyMessage += "Content-Type: " & ContentType & vbCrLf
        ReplyMessage += "Content-Length: 0" & vbCrLf
        ReplyMessage += vbCrLf
        SendHTTPMessage(sender, ReplyMessage, False)

    End Sub
    Private Const sUTF8Text = """utf-8"""
    ''' <summary>
    ''' The header ends with the blank line, so the body can follow right after it on the stream.
    ''' </summary>
    Private Function GetNormalHeader(ContentLength As Int64) As String
        Dim ReplyMessage = ""
        ReplyMessage += "HTTP/1.1 200 OK" & vbCrLf
        ReplyMessage += "Date: " + Now.ToUniversalTime.ToString("r") + vbCrLf
        ReplyMessage += "Content-Length: " & ContentLength.ToString & vbCrLf
        ReplyMessage += "Content-Type: " & ContentType & vbCrLf
        If Not bKeepAlive Then ReplyMessage += "Connection: close" & vbCrLf
        ReplyMessage += vbCrLf
        Return ReplyMessage

    End Function
    ''' <summary>
    ''' Content-Range is inclusive, so 100, 199 and 1000 give "bytes 100-199/1000" and a
    ''' Content-Length of 100.
    ''' </summary>
    Private Function Get206PartialContentHeader(RangeStart As Int64, RangeLast As Int64, TotalSize As Int64) As String
        Dim ReplyMessage = ""
        ReplyMessage += "HTTP/1.1 206 Partial Content" & vbCrLf
        ReplyMessage += "Content-Range: bytes " & String.Format("{0}-{1}/{2}", RangeStart, RangeLast, TotalSize) & vbCrLf
        ReplyMessage += "Date: " + Now.ToUniversalTime.ToString("r") + vbCrLf
        ReplyMessage += "Content-Length: " & (RangeLast - RangeStart + 1).ToString & vbCrLf
        ReplyMessage += "Content-Type: " & ContentType & vbCrLf
        If Not bKeepAlive Then ReplyMessage += "Connection: close" & vbCrLf
        ReplyMessage += vbCrLf
        Return ReplyMessage
    End Function
    ''' <summary>
    ''' The bKeepAlive parameter hides the field of the same name. After a failed write the
    ''' connection is closed and the keep-alive choice is skipped.
    ''' </summary>
    Private Sub SendHTTPMessage(sender As UPnPUserConnection, Message As String, Optional ByVal bKeepAlive As Boolean = False)
        SyncLock sender
            Dim bytes() As Byte = Encoding.UTF8.GetBytes(Message)
            Dim stream As NetworkStream = sender.client.GetStream()
            Try
                stream.Write(bytes, 0, bytes.Length)
                stream.Flush()
            Catch ex As IOException
                Debug.WriteLine(ex.Message)
                sender.Close()
                Exit Sub
            End Try

            If bKeepAlive = False Then
                sender.Close()
            Else
                sender.SetStateIDLE()
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Runs on TCPThread with the stream Start opened, and closes that stream when the body is sent
    ''' or a write fails.
    ''' </summary>
    Private Sub SendHTTPFile(AudioFileStream As Stream)
        bForceCancel = False
        TCPThreadState = TCPThreadState_Enum.Running
        SyncLock sender
            Dim bytes() As Byte
            Dim stream As NetworkStream = sender.client.GetStream()
            Dim bytesPosition As Integer = 0

            'TCP Buffer Size Setting
            sender.client.SendBufferSize = 65536
            ' Reads back the size the socket actually took, which then sets the header chunk size
            ' and the file buffer length.
            Dim BufferSz = sender.client.SendBufferSize
            sender.client.NoDelay = True

            Dim ReplyMessage As String
            ' A range with no last byte (-1) runs to the end of the stream.
            If RangeLastBytes < 0 OrElse RangeLastBytes >= AudioFileStream.Length Then RangeLastBytes = AudioFileStream.Length - 1
            If bRangeRequest Then
                ReplyMessage = Get206PartialContentHeader(RangeStartBytes, RangeLastBytes, AudioFileStream.Length)
            Else
                ReplyMessage = GetNormalHeader(AudioFileStream.Length)
            End If
            bytes = Encoding.UTF8.GetBytes(ReplyMessage)

            ' If the header fails, both the connection and the source stream are closed and the
            ' state becomes ErrorStopped, so no body is sent.
            Try
                If bytes.Length > BufferSz Then
                    While bytesPosition < bytes.Length
                        stream.Write(bytes, bytesPosition, BufferSz)
                        bytesPosition += BufferSz
                    End While
                Else
                    'Array의 길이가 tcpBuffer보다 작으면 byte전체를 전송
                    stream.Write(bytes, 0, bytes.Length)
                End If
            Catch ex As Exception
                Debug.WriteLine("다음 오류로 인해 소켓을 닫습니다:" & ex.Message)
                sender.Close()
                AudioFileStream.Close()
                TCPThreadState = TCPThreadState_Enum.ErrorStopped
                TCPThreadErrorReson = ex.Message
                Exit Sub
            End Try

            Try
                ' VB array bounds give the upper index, so a send buffer of 65536 yields 65537
                ' elements.
                Dim filebuf(sender.client.SendBufferSize) As Byte
                Dim org_content_last_pos As Int64 = AudioFileStream.Length - 1
                Dim content_length As Int64
                ' A range request seeks to its first byte and counts bytes inclusively; otherwise
                ' the whole stream from offset 0 is sent.
                If bRangeRequest Then
                    AudioFileStream.Seek(RangeStartBytes, SeekOrigin.Begin)
                    org_content_last_pos = RangeLastBytes
                    content_length = RangeLastBytes - RangeStartBytes + 1
                Else
                    AudioFileStream.Seek(0, SeekOrigin.Begin)
                    content_length = AudioFileStream.Length
                End If
                ' Called again after every chunk, so a long body keeps renewing the connection's
                ' no-timeout state.
                sender.SetStateNoTimeOut()
                bytesPosition = AudioFileStream.Position
                Dim nTotalReadBytes As Int64 = 0
                ' Ends once content_length bytes have been read, or after the chunk during which
                ' AbortRequest was called.
                Do While nTotalReadBytes < content_length
                    Dim nLeftBytes = content_length - nTotalReadBytes
                    Dim nRecommendedReadBytes = Math.Min(nLeftBytes, filebuf.Length)
                    ' The CInt conversion cannot overflow because the count is capped at the
                    ' buffer length.
                    Dim nReadBytes As Integer = AudioFileStream.Read(filebuf, 0, CInt(nRecommendedReadBytes))
                    stream.Write(filebuf, 0, nReadBytes)
                    nTotalReadBytes += nReadBytes
                    stream.Flush()
                    sender.SetStateNoTimeOut()
                    If bForceCancel Then Exit Do
                    ' Yields the CPU for a moment between chunks.
                    Thread.Sleep(1)
                Loop
                stream.Flush()
                AudioFileStream.Close()
            Catch ex As Exception
                Debug.WriteLine("Http Get Audio 파일 전송 오류 - 파일: {0}, 원인: {1}", Filepath, ex.Message)
                TCPThreadState = TCPThreadState_Enum.ErrorStopped
                TCPThreadErrorReson = ex.Message
                sender.Close()
                AudioFileStream.Close()
                Exit Sub
            End Try

            ' Holds the connection lock for up to 201 rounds of 50 ms, about ten seconds, unless a
            ' cancel comes in first.
            For waitRound As Int32 = 0 To 200
                If bForceCancel Then Exit For 'TCP Server 프로그램 종료.
                Thread.Sleep(50)
            Next
            If bKeepAlive = False Then
                sender.Close()
            Else
                sender.SetStateIDLE()
            End If

            ' A transfer cancelled part-way through also reaches Completed.
            TCPThreadState = TCPThreadState_Enum.Completed
        End SyncLock

    End Sub

    ''' <summary>
    ''' Only sets the flag, so the sending thread stops after its current chunk or wait round.
    ''' </summary>
    Public Sub AbortRequest()
        If TCPThreadState <> TCPThreadState_Enum.Running Then Exit Sub
        bForceCancel = True
    End Sub
    ''' <summary>
    ''' The state becomes Completed whether or not the thread was running, and the connection and
    ''' stream are left as the abort finds them.
    ''' </summary>
    Public Sub ForceAbort()
        If TCPThreadState = TCPThreadState_Enum.Running Then TCPThread.Abort()
        TCPThreadState = TCPThreadState_Enum.Completed

    End Sub
    ''' <summary>
    ''' The transcoding thread runs at Highest priority. Both file branches open the file the same
    ''' way, read-only and shared for reading.
    ''' </summary>
    Public Sub Start(bTranscodingToWav As Boolean)
        If bTranscodingToWav Then
            'WAV 변환
            Dim AudioStream As New BassStreamToWAV(Filepath, TrackStartTime, TrackDurationTime)
            TCPThread = New Thread(AddressOf SendHTTPFile)
            TCPThread.Priority = ThreadPriority.Highest
            TCPThread.Start(AudioStream)

        Else
            Dim sExt = GetFileExtension(Filepath).ToUpperInvariant
            If sExt = "WAV" Then
                Dim fsFile As New FileStream(Filepath, FileMode.Open, FileAccess.Read, FileShare.Read)
                TCPThread = New Thread(AddressOf SendHTTPFile)
                TCPThread.Start(fsFile)
            Else
                Dim fsFile As New FileStream(Filepath, FileMode.Open, FileAccess.Read, FileShare.Read)
                TCPThread = New Thread(AddressOf SendHTTPFile)
                TCPThread.Start(fsFile)
            End If

        End If

    End Sub
    ''' <summary>
    ''' The setter lets callers overwrite the state that the sending thread also writes.
    ''' </summary>
    Property State As TCPThreadState_Enum
        Get
            Return TCPThreadState
        End Get
        Set(value As TCPThreadState_Enum)
            TCPThreadState = value
        End Set
    End Property
    Public Function ErrorReson() As String
        Return TCPThreadErrorReson
    End Function
    ''' <summary>
    ''' RangeLast may be negative or past the end; SendHTTPFile clamps it once the stream length is
    ''' known.
    ''' </summary>
    Public Sub New(sender As UPnPUserConnection,
                   contentType As String, ByRef orgFilepath As String, bKeepAlive As Boolean, bRange As Boolean, RangeStart As Int64, RangeLast As Int64, MusicStartTime As Double, MusicDurationTime As Double)
        Me.sender = sender
        Me.ContentType = contentType
        Me.Filepath = orgFilepath
        Me.bKeepAlive = bKeepAlive
        Me.bRangeRequest = bRange
        Me.RangeStartBytes = RangeStart
        Me.RangeLastBytes = RangeLast
        Me.TrackStartTime = MusicStartTime '0 if full
        Me.TrackDurationTime = MusicDurationTime '0 if full

        Me.TCPThreadState = TCPThreadState_Enum.Idle

    End Sub
End Class
Public Class TCPFileTransferThreadPoolManager
    ''' <summary>
    ''' The check is Count &gt; MaxThreads after pruning, so a sixth transfer is still added when
    ''' five are running, and a seventh gets Nothing.
    ''' </summary>
    Private Const MaxThreads = 5
    Private Class TCPFiletransferThreadPool_type
        Public Thread As TCPFiletransferThread
        Public orginalFileName As String
        Public NetworkID As String
        Public Sub New(ByRef workThread As TCPFiletransferThread, filename As String, NetID As String)
            Me.Thread = workThread
            Me.orginalFileName = filename
            Me.NetworkID = NetID
        End Sub
    End Class

    Private ThreadPool As New List(Of TCPFiletransferThreadPool_type)
    Public Function GetNewThread(sender As UPnPUserConnection, contentType As String, ByRef orgFilepath As String, netID As String, bKeepAlive As Boolean, bRange As Boolean, RangeStart As Int64, RangeLast As Int64, TrackStartTime As Double, TrackDurationTime As Double) As TCPFiletransferThread
        ' Walks backward so RemoveAt does not shift entries not yet visited. An entry still Idle
        ' because Start has not been called is dropped too.
        For index As Integer = ThreadPool.Count - 1 To 0 Step -1
            If ThreadPool(index).Thread.State <> TCPFiletransferThread.TCPThreadState_Enum.Running Then
                ThreadPool.RemoveAt(index)
            End If
        Next
        ' Returning Nothing tells the caller the pool is full; no transfer is created.
        If ThreadPool.Count > MaxThreads Then

            Return Nothing
        Else

            Dim newThread As New TCPFiletransferThread(sender, contentType, orgFilepath, bKeepAlive, bRange, RangeStart, RangeLast, TrackStartTime, TrackDurationTime)
            ThreadPool.Add(New TCPFiletransferThreadPool_type(newThread, orgFilepath, netID))
            Return newThread
        End If

    End Function
    Public Sub Close()
        ForceStop()
    End Sub
    ''' <summary>
    ''' Asks every running transfer to cancel, waits 500 ms only if there was one, then calls
    ''' ForceAbort on any still Running.
    ''' </summary>
    Public Sub ForceStop()
        If ThreadPool Is Nothing Then Exit Sub
        Dim bHasRunningTransfer As Boolean = False
        For index = 0 To ThreadPool.Count - 1
            If ThreadPool(index) IsNot Nothing Then
                If ThreadPool(index).Thread.State = TCPFiletransferThread.TCPThreadState_Enum.Running Then
                    ThreadPool(index).Thread.AbortRequest()
                    bHasRunningTransfer = True
                End If
            End If
        Next
        If bHasRunningTransfer Then
            Thread.Sleep(500)
            For index = 0 To ThreadPool.Count - 1
                If ThreadPool(index) IsNot Nothing Then
                    If ThreadPool(index).Thread.State = TCPFiletransferThread.TCPThreadState_Enum.Running Then
                        ThreadPool(index).Thread.ForceAbort()

                    End If
                End If
            Next
        End If

    End Sub
End Class
