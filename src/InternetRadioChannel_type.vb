''' <summary>
''' Holds a radio channel's display name and stream URL, both empty by default.
''' </summary>
Public Class InternetRadioChannel_type
    Public name As String = ""
    Public URL As String = ""

    Public Sub New()
    End Sub

    Public Sub New(ByVal name As String, ByVal channelUrl As String)
        Me.name = name
        URL = channelUrl
    End Sub
End Class
