Imports System.Net
Imports System.Text
Imports System.Threading

''' <summary>
''' GENA publisher of one device: for each of its evented services, the message that holds the
''' service's state and the subscribers that are sent a NOTIFY when it changes.
''' </summary>
Public Class UPnPEventNotify
    ''' <summary>
    ''' Same member order as the Scope_enum of each message class: they are passed on by value.
    ''' </summary>
    Public Enum NotifyScope_enum
        전체
        변경된_값만
    End Enum

    ''' <summary>
    ''' One evented service. Message is one of the UPnPEventNotifyMessage_* classes.
    ''' </summary>
    Public Class ServiceEvent(Of T)
        Public Message As T
        Public Subscribers As New UPnPEventNotifyHost

        Public Sub New(newMessage As T)
            Message = newMessage
        End Sub

        Private Function Serialize(scope As NotifyScope_enum) As String
            Dim m As Object = Message
            If TypeOf m Is UPnPEventNotifyMessage_AVTransport Then Return m.Serialize(0, scope)
            If TypeOf m Is UPnPEventNotifyMessage_RenderingControl Then Return m.Serialize()
            Return m.Serialize(scope)
        End Function

        ''' <summary>
        ''' Sends what changed since the last call to every live subscriber; nothing when nothing
        ''' changed. HostAddress is the address of the server that publishes the service.
        ''' </summary>
        Public Sub SendChangeEventNotify(HostAddress As String)
            SyncLock Me
                Dim body As String = Serialize(NotifyScope_enum.변경된_값만)
                If body Is Nothing Then Exit Sub
                Subscribers.RemoveExpired()
                For Each host In Subscribers.RemoteHostList
                    SendNotify(host, body)
                Next
                If Not TypeOf CObj(Message) Is UPnPEventNotifyMessage_RenderingControl Then CObj(Message).copyCurrentToOldValues()
            End SyncLock
        End Sub

        ''' <summary>
        ''' The initial event of a new subscription: every state variable, to that subscriber only.
        ''' </summary>
        Public Sub SendInitialEventNotify(HostIndex As Integer)
            SyncLock Me
                If HostIndex < 0 OrElse HostIndex >= Subscribers.RemoteHostList.Count Then Exit Sub
                SendNotify(Subscribers.RemoteHostList(HostIndex), Serialize(NotifyScope_enum.전체))
            End SyncLock
        End Sub

        Private Sub SendNotify(host As UPnPEventNotifyHost.NotifyHostInfo_type, body As String)
            Dim target As Uri = host.uri, sid As String = host.UUID, seq As UInteger = host.SequencyNumber
            host.SequencyNumber = If(seq = UInteger.MaxValue, 1UI, seq + 1UI)
            ThreadPool.QueueUserWorkItem(
                Sub()
                    Try
                        Dim req As HttpWebRequest = WebRequest.Create(target)
                        req.Method = "NOTIFY"
                        req.ContentType = "text/xml; charset=""utf-8"""
                        req.Headers.Add("NT", "upnp:event")
                        req.Headers.Add("NTS", "upnp:propchange")
                        req.Headers.Add("SID", "uuid:" & sid)
                        req.Headers.Add("SEQ", seq.ToString)
                        req.KeepAlive = False
                        req.ServicePoint.Expect100Continue = False
                        req.Timeout = 5000
                        Dim bytes() As Byte = Encoding.UTF8.GetBytes(body)
                        req.ContentLength = bytes.Length
                        Using s = req.GetRequestStream()
                            s.Write(bytes, 0, bytes.Length)
                        End Using
                        req.GetResponse().Close()
                    Catch ex As Exception
                        Debug.Print("NOTIFY to {0} failed:{1}", target, ex.Message)
                    End Try
                End Sub)
        End Sub
    End Class

    Public AVTransport As ServiceEvent(Of UPnPEventNotifyMessage_AVTransport)
    Public RenderingControl As ServiceEvent(Of UPnPEventNotifyMessage_RenderingControl)
    Public ConnectionManager As ServiceEvent(Of UPnPEventNotifyMessage_ConnectionManager)
    Public ContentDirectory As ServiceEvent(Of UPnPEventNotifyMessage_ContentDirectory)

    ''' <summary>
    ''' The evented services of the device: the renderer's AVTransport, RenderingControl and
    ''' ConnectionManager, the server's ContentDirectory and ConnectionManager.
    ''' </summary>
    Public Sub New(DeviceType As UPnPRootDevice.UPnPDeviceType_enum)
        ConnectionManager = New ServiceEvent(Of UPnPEventNotifyMessage_ConnectionManager)(
            New UPnPEventNotifyMessage_ConnectionManager(New UPnPConnectionManagerActions.ProtocolInfo(DeviceType), New UPnPConnectionManagerActions.GetCurrentConnectionIDs))
        If DeviceType = UPnPRootDevice.UPnPDeviceType_enum.MediaServer Then
            ContentDirectory = New ServiceEvent(Of UPnPEventNotifyMessage_ContentDirectory)(New UPnPEventNotifyMessage_ContentDirectory)
        Else
            AVTransport = New ServiceEvent(Of UPnPEventNotifyMessage_AVTransport)(New UPnPEventNotifyMessage_AVTransport)
            RenderingControl = New ServiceEvent(Of UPnPEventNotifyMessage_RenderingControl)(New UPnPEventNotifyMessage_RenderingControl)
        End If
    End Sub

    ''' <summary>
    ''' The service whose URLs start with /ServiceName/, e.g. "AVTransport"; Nothing when the device
    ''' has none such. Returned as Object: the services differ in their message type.
    ''' </summary>
    Public Function GetService(ServiceName As String) As Object
        Select Case ServiceName
            Case UPnPDevice.service.ServiceType_Enum.AVTransport.ToString : Return AVTransport
            Case UPnPDevice.service.ServiceType_Enum.RenderingControl.ToString : Return RenderingControl
            Case UPnPDevice.service.ServiceType_Enum.ConnectionManager.ToString : Return ConnectionManager
            Case UPnPDevice.service.ServiceType_Enum.ContentDirectory.ToString : Return ContentDirectory
        End Select
        Return Nothing
    End Function
End Class
