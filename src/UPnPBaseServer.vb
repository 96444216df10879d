Imports System.Net, System.Net.Sockets
Imports System.Threading

''' <summary>
''' Accepts TCP connections on the host's first IPv4 address. One background thread polls all
''' connections for new data and timeouts.
''' </summary>
Public Class UPnPBaseServer

    ''' <summary>
    ''' StartTick values are compared against this Shared stopwatch. It is shared by every server
    ''' instance; StartServer starts it and never resets it.
    ''' </summary>
    Public Shared cTimer As New Stopwatch
    Public IPAddress As IPAddress
    Public Port As Integer = 0
    Public Const TimeOutmsec As Int64 = 30000
    Public ClientList As List(Of UPnPUserConnection)
    Public listener As TcpListener

    Public Event StatusUpdate(ByVal sStatus As String)
    Public Event DataReceived(ByRef sender As UPnPUserConnection, Data As String)
    Public Event ClientConnected(ByRef sender As UPnPUserConnection)
    Public Event ClientTimeOut(ByRef sender As UPnPUserConnection)
    Public Event ClientDisConnected(ByRef sender As UPnPUserConnection)
    Private ServerThread As Threading.Thread = Nothing
    Private bStopSignal As Boolean = False
    Public Function GetAllConnectionStatusAsString() As String
        Dim ReponseString As New Text.StringBuilder
        If ClientList Is Nothing Then Return "Web Server not Started." & vbCrLf
        If ClientList.Count = 0 Then Return "No Connection Exist." & vbCrLf
        ReponseString.AppendLine("Connection Counts" & ClientList.Count.ToString)
        For index As Integer = 0 To ClientList.Count - 1
            ReponseString.AppendLine("Connection No:" & index.ToString & " " & ClientList(index).STATE.ToString)
        Next
        Return ReponseString.ToString
    End Function
    Public Function StartServer(RecommendedPortNo As UInt32) As UInt32
        ' A server started before is stopped first, its thread and its connections with it.
        If ServerThread IsNot Nothing Then StopServer()
        cTimer.Start()
        ClientList.Clear()

        If listener IsNot Nothing Then
            Try
                listener.Stop()
            Catch ex As Exception
                Debug.Print("StartServer TCP Listner stop error:{0}", ex.Message)
            Finally
                listener = Nothing
            End Try
        End If


        Dim ServerIPAddress As System.Net.IPAddress = System.Net.IPAddress.Parse(Me.GetIPv4Address())
        ' Port 0 lets the OS pick a free port. A port the TcpListener constructor rejects, such as
        ' 70000, also falls back to 0.
        If RecommendedPortNo = 0 Then
            listener = New TcpListener(ServerIPAddress, 0)
        Else
            Try
                listener = New TcpListener(ServerIPAddress, RecommendedPortNo)
            Catch ex As Exception
                listener = New TcpListener(ServerIPAddress, 0)
            End Try
        End If
        'Server Restart시 SocketException이 발생하므로 기존 사용중인 포트로 연결을 허용한다.
        listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, 1)

        ' TcpListener only accepts this setting before Start.
        listener.ExclusiveAddressUse = False

        Try
            listener.Start()
        Catch ex As Exception

            ' Any start failure is replaced by a localized ApplicationException, and the original
            ' exception is not passed on.
            Throw New ApplicationException(mCommon.rm.GetString("UPnP.Server.CantStartHTTPServer"))

        End Try
        IPAddress = ServerIPAddress
        ' The bound port is read back here because port 0 gets its real value only after Start.
        Port = CType(listener.LocalEndpoint, System.Net.IPEndPoint).Port
        RaiseEvent StatusUpdate("Server started")
        bStopSignal = False
        ServerThread = New Threading.Thread(AddressOf ClientControl)
        ServerThread.IsBackground = True
        ServerThread.Priority = Threading.ThreadPriority.Highest
        ServerThread.Start()
        Return Port
    End Function
    ''' <summary>
    ''' Pending() keeps AcceptTcpClient from blocking the polling loop, and every queued connection
    ''' is accepted in one pass. Each index is the list count at accept time and is never
    ''' renumbered, so it can repeat after removals.
    ''' </summary>
    Private Sub doListen()

        While listener IsNot Nothing AndAlso listener.Pending()
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim NewSock As New UPnPUserConnection(client, ClientList.Count)
            ClientList.Add(NewSock)   '// adds client to list of all clients
            OnClientConnect(NewSock)
            AddHandler NewSock.DataReceived, AddressOf OnDataReceived
            AddHandler NewSock.ClientClose, AddressOf OnClientDisconnect
        End While
    End Sub
    Private Sub ClientControl()
        Do
            If bStopSignal Then Exit Do

            'Client 연결 요청 대기
            doListen()
            '// checks if any clients are in need of servicing
            If ClientList IsNot Nothing Then
                Try
                    ' The loop goes backwards because CloseClient removes entries. The next line
                    ' skips indexes the list has already lost, for example through
                    ' OnClientDisconnect.
                    For index As Int32 = ClientList.Count - 1 To 0 Step -1
                        If index > (ClientList.Count - 1) Then Continue For
                        With ClientList(index)
                            Select Case .STATE
                                Case UPnPUserConnection.CLIENTSTATE.STATE_IDLE
                                    '유휴시간이 30초가 넘으면 연결을 강제로 종료한다.
                                    If cTimer.ElapsedMilliseconds - .StartTick > TimeOutmsec Then
                                        ' At most one connection is closed per pass. The rest are
                                        ' checked on the next pass about 1 ms later.
                                        .STATE = UPnPUserConnection.CLIENTSTATE.STATE_RUN_NO_TIMEOUT
                                        CloseClient(ClientList(index))
                                        Exit For
                                    End If
                                    ' Only idle connections are polled for incoming requests.
                                    ClientList(index).WaitingForDataArrival()

                                Case UPnPUserConnection.CLIENTSTATE.STATE_RUN
                                    '응답 없이 30초가 넘으면 연결을 강제로 종료한다.
                                    If cTimer.ElapsedMilliseconds - .StartTick > TimeOutmsec Then
                                        .STATE = UPnPUserConnection.CLIENTSTATE.STATE_RUN_NO_TIMEOUT
                                        Debug.WriteLine("실행중 시간 초과(응답 없음)로 소켓을 닫습니다:" & ClientList(index).ClientIndex.ToString)
                                        RaiseEvent ClientTimeOut(ClientList(index))
                                        CloseClient(ClientList(index))
                                        Exit For
                                    End If

                                ' Connections in this state are never timed out or polled here.
                                Case UPnPUserConnection.CLIENTSTATE.STATE_RUN_NO_TIMEOUT
                            End Select
                        End With
                    Next
                Catch ex As Exception
                    ' Connections are also closed, and so removed from the list, by the threads
                    ' that answer them; an index lost that way is caught here.
                    Debug.WriteLine("클라이언트 관리 오류:" & ex.Message)
                End Try
            End If
            Thread.Sleep(1)
        Loop While bStopSignal = False

    End Sub
    Sub StopServer()
        ' The polling thread stops at its next check of bStopSignal, and is waited for before
        ' its list and listener are touched.
        bStopSignal = True
        If ServerThread IsNot Nothing Then ServerThread.Join()
        If ClientList IsNot Nothing Then
            Try
                For client_index = ClientList.Count - 1 To 0 Step -1
                    CloseClient(ClientList(client_index))
                Next
            Catch ex As Exception
                Debug.WriteLine(ex.Message)
            End Try
        End If
        Try
            If listener IsNot Nothing Then
                listener.Stop() : listener = Nothing


            End If

        Catch ex As Exception
            Debug.WriteLine(ex.Message)
        End Try
        Debug.WriteLine("Server stopped")
    End Sub


    Public Sub OnDataReceived(ByRef sender As UPnPUserConnection, data As String)
        ' Empty data is not forwarded to DataReceived.
        If Len(data) > 0 Then RaiseEvent DataReceived(sender, data)
    End Sub

    Public Sub OnClientConnect(sender As UPnPUserConnection)
        RaiseEvent ClientConnected(sender)
    End Sub

    Public Sub CloseClient(sender As UPnPUserConnection)
        If sender Is Nothing Then Exit Sub
        ' The connection is removed from the list and closed; its handlers go first, so its Close
        ' does not come back here. The assignment below clears just the local ByVal parameter.
        RemoveHandler sender.DataReceived, AddressOf OnDataReceived
        RemoveHandler sender.ClientClose, AddressOf OnClientDisconnect
        ClientList.Remove(sender)
        sender.Close()
        sender = Nothing
    End Sub
    Public Sub OnClientDisconnect(ByRef sender As UPnPUserConnection)
        CloseClient(sender)
    End Sub


    Public Sub DisplaySocketConnection()
        Debug.WriteLine("클라이언트 개수: " & ClientList.Count.ToString)
    End Sub

    Public Sub New()
        ClientList = New List(Of UPnPUserConnection)
    End Sub


    ''' <summary>
    ''' Returns an empty string when the host has no IPv4 address, and StartServer's IPAddress.Parse
    ''' then throws.
    ''' </summary>
    Public Function GetIPv4Address() As String
        '// returns the first IPv4 address in the list
        Dim output As String = cConfig.Values.UPnPServerAddress

        If output <> String.Empty Then Return output

        For Each ip As IPAddress In Dns.GetHostAddresses(Dns.GetHostName())
            If (ip.AddressFamily.ToString = "InterNetwork") Then
                output = ip.ToString : Exit For
            End If
        Next

        Return output
    End Function
End Class
