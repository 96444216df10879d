Imports System.IO
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' One accepted connection of UPnPBaseServer. The server polls it while idle; a whole HTTP request
''' (its head and its body, by Content-Length or chunked) is then read and raised as DataReceived,
''' with the chunk framing taken out.
''' </summary>
Public Class UPnPUserConnection
    Public Enum CLIENTSTATE
        STATE_IDLE
        STATE_RUN
        STATE_RUN_NO_TIMEOUT
    End Enum
    Public client As TcpClient
    Public ClientIndex As Integer
    Public STATE As CLIENTSTATE = CLIENTSTATE.STATE_IDLE
    ''' <summary>
    ''' Milliseconds of UPnPBaseServer.cTimer when the current state began.
    ''' </summary>
    Public StartTick As Long

    Public Event DataReceived(ByRef sender As UPnPUserConnection, Data As String)
    Public Event ClientClose(ByRef sender As UPnPUserConnection)

    Private Const ReadTimeOutmsec As Integer = 5000

    Public Sub New(Client As TcpClient, Index As Integer)
        Me.client = Client
        ClientIndex = Index
        StartTick = UPnPBaseServer.cTimer.ElapsedMilliseconds
    End Sub

    ''' <summary>
    ''' Returns at once when nothing has arrived. A peer that has closed its side is closed here.
    ''' </summary>
    Public Sub WaitingForDataArrival()
        Dim Data As String
        Try
            If client.Available = 0 Then
                ' Readable with nothing to read is a closed peer; data may also have come in since.
                If client.Client.Poll(0, SelectMode.SelectRead) AndAlso client.Available = 0 Then Close()
                Exit Sub
            End If
            STATE = CLIENTSTATE.STATE_RUN
            StartTick = UPnPBaseServer.cTimer.ElapsedMilliseconds
            Data = ReadRequest()
        Catch ex As Exception
            Debug.Print("UPnPUserConnection read error:{0}", ex.Message)
            Close()
            Exit Sub
        End Try
        RaiseEvent DataReceived(Me, Data)
    End Sub

    Private Function ReadRequest() As String
        Dim stream As NetworkStream = client.GetStream()
        stream.ReadTimeout = ReadTimeOutmsec
        Dim head As New StringBuilder
        Do Until head.ToString.EndsWith(vbCrLf & vbCrLf)
            Dim b As Integer = stream.ReadByte()
            If b < 0 Then Throw New IOException("connection closed")
            head.Append(ChrW(b))
        Loop
        Dim sHead As String = Encoding.UTF8.GetString(Encoding.GetEncoding(28591).GetBytes(head.ToString))
        Dim headers As String = sHead.ToUpperInvariant
        Dim body As New MemoryStream
        If headers.Contains(vbLf & "EXPECT: 100-CONTINUE") Then
            Dim cont() As Byte = Encoding.ASCII.GetBytes("HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
            stream.Write(cont, 0, cont.Length)
        End If
        If headers.Contains(vbLf & "TRANSFER-ENCODING: CHUNKED") Then
            Do
                Dim size As Integer = Convert.ToInt32(ReadLine(stream).Split(";"c)(0).Trim, 16)
                If size = 0 Then Exit Do
                ReadBytes(stream, body, size)
                ReadLine(stream)
            Loop
            Do Until ReadLine(stream) = "" : Loop
        Else
            Dim i As Integer = headers.IndexOf(vbLf & "CONTENT-LENGTH:")
            If i >= 0 Then ReadBytes(stream, body, CInt(Val(sHead.Substring(i + 16).Split(CChar(vbCr))(0))))
        End If
        Return sHead & Encoding.UTF8.GetString(body.ToArray)
    End Function

    Private Function ReadLine(stream As NetworkStream) As String
        Dim line As New StringBuilder
        Do
            Dim b As Integer = stream.ReadByte()
            If b < 0 Then Throw New IOException("connection closed")
            If b = 10 Then Return line.ToString.TrimEnd(CChar(vbCr))
            line.Append(ChrW(b))
        Loop
    End Function

    Private Sub ReadBytes(stream As NetworkStream, dest As MemoryStream, count As Integer)
        Dim buf(count - 1) As Byte
        Dim done As Integer = 0
        Do While done < count
            Dim n As Integer = stream.Read(buf, done, count - done)
            If n <= 0 Then Throw New IOException("connection closed")
            done += n
        Loop
        dest.Write(buf, 0, count)
    End Sub

    ''' <summary>
    ''' Back to idle for the next request on a kept-alive connection.
    ''' </summary>
    Public Sub SetStateIDLE()
        StartTick = UPnPBaseServer.cTimer.ElapsedMilliseconds
        STATE = CLIENTSTATE.STATE_IDLE
    End Sub

    Public Sub SetStateNoTimeOut()
        STATE = CLIENTSTATE.STATE_RUN_NO_TIMEOUT
    End Sub

    Public Sub Close()
        Try
            client.Close()
        Catch ex As Exception
            Debug.Print("UPnPUserConnection close error:{0}", ex.Message)
        End Try
        RaiseEvent ClientClose(Me)
    End Sub
End Class
