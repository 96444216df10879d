''' <summary>
''' A confirmation box with Yes and No buttons.
''' </summary>
Public Class frmYesOrNo

    ''' <summary>
    ''' Shows the message modally over the owner and returns Yes or No; Escape answers No. The box keeps
    ''' its control box: without one, Mono cuts the buttons off.
    ''' </summary>
    Public Function ShowMessage(Message As String, Caption As String, Owner As IWin32Window) As DialogResult
        LabelMessage.Text = Message
        Me.Text = Caption
        Return Me.ShowDialog(Owner)
    End Function
End Class
