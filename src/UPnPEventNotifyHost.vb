' Keeps the table of event subscribers, one entry per subscription UUID holding its callback
' address, event sequence counter and expiry time. Process takes a parsed subscription request,
' first drops expired entries, then adds, renews or removes by UUID. It returns the affected list
' index, or -1. The AVTransport event message object is created together with the table and
' exposed as a field.
Imports System.Collections.Generic

Public Class UPnPEventNotifyHost
#Region "field"
    Public RemoteHostList As List(Of NotifyHostInfo_type)
#End Region

#Region "property"
    Public Class NotifyHostInfo_type
        Public uri As Uri           '이벤트 전송할 주소
        Public UUID As String
        ''' <summary>
        ''' Reset to 0 when a subscription is added or re-added; renewals leave it unchanged.
        ''' </summary>
        Public SequencyNumber As UInteger
        Public ExpireDate As Date

        ''' <summary>
        ''' Compares against local Now, so an entry stays valid up to and including its expiry tick.
        ''' </summary>
        Public Function isExpired() As Boolean
            If Now.Ticks > ExpireDate.Ticks Then Return True
            Return False
        End Function
        ''' <summary>
        ''' The expiry is counted from the moment of the call; a timeout of 1800 gives an expiry 30
        ''' minutes later.
        ''' </summary>
        Public Sub SetExpireDate(ByVal timeoutSeconds As Integer)
            ExpireDate = Now.Add(New TimeSpan(0, 0, timeoutSeconds))
        End Sub
        Public Sub New()
            SequencyNumber = 0
        End Sub
    End Class

#End Region

    ''' <summary>
    ''' Returns -1 for a Nothing request, for an unknown UUID on renew or unsubscribe, and for an
    ''' unlisted subscribe type. Expired entries are removed before the lookup, so a renew for an
    ''' expired UUID finds nothing.
    ''' </summary>
    Public Function Process(p As UPnPEventParser.Subscription_type) As Integer
        If p Is Nothing Then Return -1
        Dim hostIndex As Integer
        RemoveExpired()
        Select Case p.SubscribeType
            Case UPnPEventParser.SubscribeType_enum.SUBSCRIBE_INIT
                '주어진 값으로 새로운 NotifyHostInfo를 생성해서 추가한다.
                With p
                    ' Every callback URL is passed with the same UUID. Since Add matches by UUID,
                    ' later URLs update the entry made for the first one, and its uri ends up as
                    ' the last URL.
                    For i As Integer = 0 To .CallbackList.Count - 1
                        hostIndex = Add(New Uri(.CallbackList(i)), .UUID, .TimeOut)
                        If hostIndex < 0 Then Exit For
                    Next
                End With
                Return hostIndex

            Case UPnPEventParser.SubscribeType_enum.SUBSCRIBE_RENEW
                Return Update(p.UUID, p.TimeOut)

            Case UPnPEventParser.SubscribeType_enum.UNSUBSCRIBE
                Return Remove(p.UUID)

        End Select
        Return -1
    End Function

    ''' <summary>
    ''' An existing UUID is refreshed in place with a new uri, a new expiry and a counter of 0, and
    ''' keeps its index. Otherwise a new entry is appended, and its index is Count - 1.
    ''' </summary>
    Private Function Add(ByVal Uri As Uri, ByVal uuid As String, ByVal timeoutSeconds As Integer) As Integer
        '이벤트 전송할 주소(다수)를 추가한다. 동일한 UUID가 있을경우...?갱신? 실패?
        Dim info As NotifyHostInfo_type
        For i As Integer = 0 To RemoteHostList.Count - 1
            If RemoteHostList(i).UUID = uuid Then
                With RemoteHostList(i)
                    .uri = Uri
                    .SetExpireDate(timeoutSeconds)
                    .SequencyNumber = 0
                End With
                Return i
            End If
        Next
        info = New NotifyHostInfo_type
        info.uri = Uri
        info.UUID = uuid
        info.SetExpireDate(timeoutSeconds)
        RemoteHostList.Add(info)
        Return RemoteHostList.Count - 1
    End Function
    ''' <summary>
    ''' A renewal only extends the expiry; the uri and the sequence counter stay as they were.
    ''' </summary>
    Private Function Update(ByVal uuid As String, ByVal timeoutSeconds As Integer) As Integer
        For i As Integer = 0 To RemoteHostList.Count - 1
            If RemoteHostList(i).UUID = uuid Then
                RemoteHostList(i).SetExpireDate(timeoutSeconds)
                Return i
            End If
        Next
        Return -1
    End Function
    Private Function Remove(ByVal uuid As String) As Integer
        ' Removes the first match found scanning backward and returns the index it had; the
        ' entries after it shift down by one.
        For i As Integer = RemoteHostList.Count - 1 To 0 Step -1
            If RemoteHostList(i).UUID = uuid Then
                RemoteHostList.RemoveAt(i)
                Return i
            End If
        Next
        Return -1
    End Function
    Public Sub RemoveExpired()
        ' Scanning from the end lets RemoveAt run without skipping the entry that shifts into the
        ' removed slot.
        For i As Integer = RemoteHostList.Count - 1 To 0 Step -1
            If RemoteHostList(i).isExpired Then
                RemoteHostList.RemoveAt(i)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns the highest index holding the UUID, or -1.
    ''' </summary>
    Public Function FindUUIDInHostList(ByVal UUID As String) As Integer
        For i As Integer = RemoteHostList.Count - 1 To 0 Step -1
            If RemoteHostList(i).UUID = UUID Then
                Return i
            End If
        Next
        Return -1
    End Function

    Public EventNotifyMessage_AVTransport As UPnPEventNotifyMessage_AVTransport
    Public Sub New()
        RemoteHostList = New List(Of NotifyHostInfo_type)
        EventNotifyMessage_AVTransport = New UPnPEventNotifyMessage_AVTransport
    End Sub
End Class
