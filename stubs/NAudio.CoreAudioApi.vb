' Stand-in for the system's audio endpoint of NAudio.Wasapi (NAudio.CoreAudioApi), whose COM
' interfaces need Windows. Only the members JalreLia calls: the default render endpoint, holding its
' master level (0..1) and mute in memory for as long as the process runs.
Namespace Global.NAudio.CoreAudioApi
    Public Enum DataFlow
        Render
    End Enum

    Public Enum Role
        Multimedia
    End Enum

    Public Class MMDeviceEnumerator
        ' One render endpoint per process; every MMDevice opened on it shares its level and mute.
        Private Shared DefaultRenderVolume As New AudioEndpointVolume

        Public Function GetDefaultAudioEndpoint(dataFlow As DataFlow, role As Role) As MMDevice
            Return New MMDevice(DefaultRenderVolume)
        End Function
    End Class

    Public Class MMDevice
        Public ReadOnly Property AudioEndpointVolume As AudioEndpointVolume

        Friend Sub New(endpointVolume As AudioEndpointVolume)
            AudioEndpointVolume = endpointVolume
        End Sub
    End Class

    Public Class AudioEndpointVolume
        Public Property MasterVolumeLevelScalar As Single = 1
        Public Property Mute As Boolean
    End Class
End Namespace
