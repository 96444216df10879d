''' <summary>
''' The specVersion element of a device description. The field names are the XML tag names.
''' </summary>
Public Class UPnPSpecVersion
    Public major As Integer
    Public minor As Integer

    Public Sub New()
    End Sub

    Public Sub New(Major As Integer, Minor As Integer)
        Me.major = Major
        Me.minor = Minor
    End Sub
End Class
