''' <summary>
''' The window whose handle the local player gives the sound device (SetCooperativeLevel).
''' </summary>
Public Class frmUPnPNetworkPlayer
    Inherits System.Windows.Forms.Form
End Class
