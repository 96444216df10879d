Imports System.Net
Imports System.Threading
Imports System.Runtime.InteropServices

''' <summary>
''' Threading is the same as in AsyncTextReader: both events arrive on thread-pool threads, and
''' ListIndex only identifies the caller's slot.
''' </summary>
Public Class AsyncImageReader

    Private Class WebRequestState
        Public Request As WebRequest
        Public imageURI As Uri
        Public ListIndex As Integer
        ' 1 once ReadFail is raised: a request that times out also ends in ReadCallBack with an
        ' error, and whichever comes first reports it.
        Public FailReported As Integer
        Sub New(ByVal newRequest As WebRequest, ByVal ImageURI As Uri, ByVal ListIndex As Integer)
            Request = newRequest
            Me.imageURI = ImageURI
            Me.ListIndex = ListIndex
        End Sub
    End Class
    ' Timeout 파라메터는, 타임아웃 이벤트를 발생시키기 위한 시간(ms단위)이다.
    Public ReadTimeout As Integer = 5000 '5초

    Public Event ReadComplete(ByVal image As Image, ByVal imageURI As Uri, ByVal ListIndex As Integer)
    Public Event ReadFail(ByVal imageURI As Uri, ByVal ListIndex As Integer)

    Public Sub LoadImageAsync(ByVal imageURI As Uri, ByVal ListIndex As Integer)
        ' A Nothing URI returns silently and raises neither ReadComplete nor ReadFail, so a caller
        ' waiting on that ListIndex gets no answer.
        If imageURI Is Nothing Then Exit Sub
        Dim request As WebRequest
        request = WebRequest.Create(imageURI)
        request.Timeout = ReadTimeout

        Dim state As New WebRequestState(request, imageURI, ListIndex)
        '각 콜백에 대한 상태를 전달하여, 비동기 콜백에 대한 요청을 식별할 수 있게 한다. 
        'RegisterWaitForSingleObject 메소드는 요청이 타입아웃 될 수 있도록 한다.
        Dim async As IAsyncResult = request.BeginGetResponse(AddressOf ReadCallBack, state)
        ' This wait enforces ReadTimeout because BeginGetResponse ignores WebRequest.Timeout. With
        ' 5000, ReadFail comes about five seconds after a request that got no response.
        ThreadPool.RegisterWaitForSingleObject(async.AsyncWaitHandle, AddressOf TimeoutCallback, state, request.Timeout, True)
    End Sub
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
            If Interlocked.Exchange(requestState.FailReported, 1) = 0 Then RaiseEvent ReadFail(requestState.imageURI, requestState.ListIndex)
            '        Proper resources are released when a response does not occur and the WebRequest call is aborted.
            '    응답이 발생하지 않아 WebRequest가 연결된 상태에서 연결을 끊었을 때, 적당한 리소스를 방출한다.
        End If

    End Sub
    ''' <summary>
    ''' The handler of ReadComplete receives the only reference to the image and so owns it,
    ''' including its disposal.
    ''' </summary>
    Private Sub ReadCallBack(ByVal result As IAsyncResult)
        Dim request As WebRequest = (CType(result.AsyncState, WebRequestState)).Request
        Dim thisstate As WebRequestState = (CType(result.AsyncState, WebRequestState))

        Dim returnImage As Image = Nothing
        Dim response As WebResponse = Nothing
        Try
            response = request.EndGetResponse(result)
        Catch e As Exception
            Debug.Print("요청한 {0} 이미지를 가져올 수 없습니다: {1}", request.RequestUri, e.Message)
            If Interlocked.Exchange(thisstate.FailReported, 1) = 0 Then RaiseEvent ReadFail(thisstate.imageURI, thisstate.ListIndex)
            Exit Sub
        End Try
        ' Data that is not a valid image raises ReadFail just like a network failure. The two
        ' cases differ only in the Debug output, which release builds omit.
        Try
            ' An Image made by FromStream needs its stream for its whole lifetime, so it gets a copy
            ' in memory; the response is closed, which gives its connection back for the next request.
            Dim copy As New IO.MemoryStream
            Using res_stream As IO.Stream = response.GetResponseStream
                res_stream.CopyTo(copy)
            End Using
            response.Close()
            returnImage = Image.FromStream(copy)
        Catch e As Exception
            Debug.Print("요청한 {0} 이미지가 손상되어 있습니다: {1}", request.RequestUri, e.Message)
            RaiseEvent ReadFail(thisstate.imageURI, thisstate.ListIndex)
            Exit Sub
        End Try
        '    The End method is called in the asynchronous callback method to end the request. 
        '    The method returns a response and can throw exceptions if errors have occured during the call.
        '    End메소드는 비동기 콜백메소드에서 리퀘스트를 종료하기 위하여 불려진다.
        '    이 메소드는 콜 도중 에러가 발생했을 때 예외를 일으킬 수 있고 리스폰스를 리턴한다.
        RaiseEvent ReadComplete(returnImage, thisstate.imageURI, thisstate.ListIndex)
    End Sub
End Class
