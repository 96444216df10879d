Imports System.IO
Imports System.Net
Imports System.Threading

''' <summary>
''' AsyncTextReader for a request that is already built (its body written): the response text comes
''' back in ReadComplete, a failure or a timeout of Request.Timeout in ReadFail, once per request.
''' Events are raised on thread-pool threads.
''' </summary>
Public Class AsyncRequest
    Public Event ReadComplete(sResult As String, WEBRequest As HttpWebRequest, ListIndex As Integer)
    Public Event ReadFail(WEBRequest As HttpWebRequest, ListIndex As Integer)

    Private Class RequestState
        Public Request As HttpWebRequest
        Public ListIndex As Integer
        Public Finished As Integer = 0
        Public Done As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
    End Class

    ''' <summary>
    ''' The task ends once ReadComplete or ReadFail has been raised for the request.
    ''' </summary>
    Public Function ReadAsync(Request As HttpWebRequest, ListIndex As Integer) As Task
        Dim state As New RequestState With {.Request = Request, .ListIndex = ListIndex}
        Dim async As IAsyncResult = Request.BeginGetResponse(AddressOf ReadCallBack, state)
        ThreadPool.RegisterWaitForSingleObject(async.AsyncWaitHandle, AddressOf TimeoutCallback, state, Request.Timeout, True)
        Return state.Done.Task
    End Function

    Private Sub TimeoutCallback(state As Object, timeOut As Boolean)
        If Not timeOut Then Exit Sub
        Dim s As RequestState = CType(state, RequestState)
        If Interlocked.Exchange(s.Finished, 1) = 1 Then Exit Sub
        s.Request.Abort()
        RaiseEvent ReadFail(s.Request, s.ListIndex)
        s.Done.SetResult(True)
    End Sub

    Private Sub ReadCallBack(result As IAsyncResult)
        Dim s As RequestState = CType(result.AsyncState, RequestState)
        Dim returnString As String
        Try
            Using response As WebResponse = s.Request.EndGetResponse(result)
                Using reader As New StreamReader(response.GetResponseStream())
                    returnString = reader.ReadToEnd()
                End Using
            End Using
        Catch ex As Exception
            Debug.Print("AsyncRequest error:{0}", ex.Message)
            If Interlocked.Exchange(s.Finished, 1) = 0 Then
                RaiseEvent ReadFail(s.Request, s.ListIndex)
                s.Done.SetResult(True)
            End If
            Exit Sub
        End Try
        If Interlocked.Exchange(s.Finished, 1) = 0 Then
            RaiseEvent ReadComplete(returnString, s.Request, s.ListIndex)
            s.Done.SetResult(True)
        End If
    End Sub
End Class
