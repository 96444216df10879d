Imports System.IO
Imports System.Net
Imports System.Threading

''' <summary>
''' Events are raised on thread-pool threads, not the UI thread, so Windows Forms handlers must use
''' Invoke before touching controls. ListIndex is passed back unchanged so the caller can match a
''' result to its slot.
''' </summary>
Public Class AsyncTextReader
    Public Event ReadComplete(ByVal sResult As String, ByVal RemoteURI As Uri, ByVal ListIndex As Integer)
    Public Event ReadFail(ByVal HostURI As Uri, ByVal ListIndex As Integer)
    ''' <summary>
    ''' Read once per request in LoadAsync, so changing it affects only later calls. With 3000,
    ''' ReadFail fires about three seconds after a request that got no response.
    ''' </summary>
    Public ReadTimeout As Integer = 3000 '단위 Milisecound

    Private Class WebRequestState '얘는 어디에서나 쓰는거니까 그냥 만들어서 쓰면돼지.
        Public Request As WebRequest
        Public URI As Uri
        Public ListIndex As Integer
        ' 1 once ReadFail is raised: a request that times out also ends in ReadCallBack with an
        ' error, and whichever comes first reports it.
        Public FailReported As Integer
        Sub New(ByVal newRequest As WebRequest, ByVal RemoteURI As Uri, ByVal ListIndex As Integer)
            Request = newRequest
            URI = RemoteURI
            Me.ListIndex = ListIndex
        End Sub
    End Class

    ''' <summary>
    ''' There is no Nothing check here, so WebRequest.Create throws on the caller's thread instead
    ''' of raising ReadFail.
    ''' </summary>
    Public Sub LoadAsync(ByVal RemoteURI As Uri, ByVal ListIndex As Integer)
        Dim request As WebRequest
        request = WebRequest.Create(RemoteURI)
        request.Timeout = ReadTimeout
        Dim state As New WebRequestState(request, RemoteURI, ListIndex)

        ' WebRequest.Timeout does not apply to BeginGetResponse, so the wait registered below
        ' enforces the limit. With executeOnlyOnce True, TimeoutCallback runs at most once per
        ' request.
        Dim async As IAsyncResult = request.BeginGetResponse(AddressOf ReadCallBack, state)
        '각 콜백에 대한 상태를 전달하여, 비동기 콜백에 대한 요청을 식별할 수 있게 한다. 
        'RegisterWaitForSingleObject 메소드는 요청이 타입아웃 될 수 있도록 한다.
        ThreadPool.RegisterWaitForSingleObject(async.AsyncWaitHandle, AddressOf TimeoutCallback, state, request.Timeout, True)
    End Sub
    ''' <summary>
    ''' When timeOut is False, the handle was signalled by a completed response, and only
    ''' ReadCallBack reports that request.
    ''' </summary>
    Private Sub TimeoutCallback(ByVal state As Object, ByVal timeOut As Boolean)
        '        The TimeoutCallback The RegisterWaitForSingleObject is implemented to call the TimeoutCallback method, 
        '        if a response is not recieved within the specified time-outs (Timeout property of WebRequest class)
        '    TimeoutCallback 실행은 WebRequest 클래스의 타임아웃 프로퍼티에 지정된 시간이 지난 후에도 응답을 받지 못하였을 경우,
        '    RegisterWaitForSingleObject에 의해 불려진다.

        If timeOut Then
            Dim requestState As WebRequestState
            requestState = CType(state, WebRequestState)
            '       The WebRequest class provides an Abort method so that the request can be called when the response times-out. The method call is made if a time-out has occured. 
            '       Through the state parameter of the TimeOutCallBack method, the state of the request is shared between the Async call and the time-out call.
            '    WebRequest클래스는 응답이 타임아웃됐을 때 연결을 끊는 Abort Method를 제공한다. 타임아웃이 발생했을 때, 연결은 끊어진다.
            '    TimeOutCallBack메소드의 state인자를 통해 요청의 상태가 Async Call와 time-out Call간에 공유된다. 
            requestState.Request.Abort()
            If Interlocked.Exchange(requestState.FailReported, 1) = 0 Then RaiseEvent ReadFail(requestState.URI, requestState.ListIndex)
            '        Proper resources are released when a response does not occur and the WebRequest call is aborted.
            '    응답이 발생하지 않아 WebRequest가 연결된 상태에서 연결을 끊었을 때, 적당한 리소스를 방출한다.
        End If

    End Sub
    Private Sub ReadCallBack(ByVal result As IAsyncResult)
        Dim request As WebRequest = (CType(result.AsyncState, WebRequestState)).Request
        Dim thisstate As WebRequestState = (CType(result.AsyncState, WebRequestState))

        Dim response As WebResponse = Nothing
        Try
            response = request.EndGetResponse(result)
        Catch e As Exception
            If Interlocked.Exchange(thisstate.FailReported, 1) = 0 Then RaiseEvent ReadFail(thisstate.URI, thisstate.ListIndex)
            Exit Sub
        End Try
        '스레드에 리턴된 문자열이 없도록 문자열을 전부 읽고 RaiseEvent한다.
        Dim returnString As String = ""
        Using res_stream As Stream = response.GetResponseStream()
            ' StreamReader decodes as UTF-8 unless a byte order mark says otherwise. The charset
            ' declared by the response is not consulted.
            Using reader As New StreamReader(res_stream)
                Try
                    returnString = reader.ReadToEnd()
                Catch ex As Exception
                    Debug.Print("ReadCallBack 읽기에서 오류 발생:" & ex.Message)
                    RaiseEvent ReadFail(thisstate.URI, thisstate.ListIndex)
                    Exit Sub
                End Try
                reader.Close()
            End Using
            res_stream.Close()
        End Using
        response.Close()
        RaiseEvent ReadComplete(returnString, thisstate.URI, thisstate.ListIndex)
    End Sub
End Class
