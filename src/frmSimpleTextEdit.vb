' Runs a modeless text-editing window as if it were modal: ShowAndEdit shows the form, then pumps
' messages with Application.DoEvents until the OK or Cancel handler, or ForceCancel, sets Result
' to OK or Cancel, and then copies the box text out and closes. Result and MyFormOwner are the
' state shared between that loop, the button handlers and ForceCancel. The right-click menu
' enables Cut, Copy and Delete only when text is selected, and Paste only when the clipboard holds
' text.
Option Strict Off
Option Explicit On
Imports System.Text

Public Class frmSimpleTextEdit

    Dim Result As DialogResult
    Dim MyFormOwner As IWin32Window = Nothing
    Dim inputText As String = ""
    Public ReturnText As String = ""


    Private Sub ButtonOK_Click(sender As Object, e As EventArgs) Handles ButtonOK.Click
        Result = DialogResult.OK
        ReturnText = TextBoxEdit.Text
    End Sub


    Private Sub ButtonCancel_Click(sender As Object, e As EventArgs) Handles ButtonCancel.Click
        Result = DialogResult.Cancel
    End Sub


    Private Sub EditPopUp_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles EditPopUp.Opening
        Dim TextSelected As Boolean = If(TextBoxEdit.SelectedText.Length = 0, False, True)
        mnuCut.Enabled = TextSelected
        mnuCopy.Enabled = TextSelected
        mnuDelete.Enabled = TextSelected
        mnuPaste.Enabled = Clipboard.ContainsText
    End Sub

    Private Sub mnuCut_Click(sender As Object, e As EventArgs) Handles mnuCut.Click
        TextBoxEdit.Cut()
    End Sub
    Private Sub mnuCopy_Click(sender As Object, e As EventArgs) Handles mnuCopy.Click
        TextBoxEdit.Copy()
    End Sub
    Private Sub mnuPaste_Click(sender As Object, e As EventArgs) Handles mnuPaste.Click
        TextBoxEdit.Paste()
    End Sub
    Private Sub mnuDelete_Click(sender As Object, e As EventArgs) Handles mnuDelete.Click
        TextBoxEdit.SelectedText = ""
    End Sub

    Public Function ShowAndEdit(InText As String, Title As String, ByRef ReturnText As String,
                                position As Point,
                                Optional FormOwner As IWin32Window = Nothing) As DialogResult
        ButtonOK.Text = rm.GetString("Common.OK")
        ButtonCancel.Text = rm.GetString("Common.Cancel")

        ' Reset so that an OK or Cancel left over from an earlier call cannot end the wait loop at
        ' once.
        Result = DialogResult.None

        Me.Text = Title

        TextBoxEdit.Text = InText

        If FormOwner Is Nothing Then
            MyFormOwner = Nothing
            Me.Show()
        Else
            ' If showing with the owner throws, the form closes and Cancel is returned before the
            ' wait loop, leaving the caller's ReturnText untouched.
            Try
                Me.Show(FormOwner)
            Catch ex As Exception
                Me.Close()
                Result = DialogResult.Cancel
                Return Result
            End Try
            MyFormOwner = FormOwner
        End If

        Location = position

        ' Busy-waits on the UI thread; only a Result of OK or Cancel ends it.
        Do
            Application.DoEvents()

        Loop Until Result = DialogResult.OK Or Result = DialogResult.Cancel


        ' This assigns the ByRef parameter, not the public field, so the caller gets the box text
        ' even on Cancel and must check the returned result.
        ReturnText = TextBoxEdit.Text
        MyFormOwner = Nothing
        Me.Close()

        Return Result
    End Function


    ''' <summary>
    ''' Cancels only the dialog opened with this same owner reference; a dialog shown without an
    ''' owner matches a Nothing argument.
    ''' </summary>
    Sub ForceCancel(ByRef FormOwner As IWin32Window)
        If MyFormOwner IsNot FormOwner Then Exit Sub

        Result = DialogResult.Cancel
    End Sub

    Private Sub frmSimpleTextEdit_Load(sender As Object, e As EventArgs) Handles Me.Load
        ButtonOK.Text = rm.GetString("Common.OK")
        ButtonCancel.Text = rm.GetString("Common.Cancel")
        mnuCut.Text = rm.GetString("Common.Cut")
        mnuCopy.Text = rm.GetString("Common.Copy")
        mnuPaste.Text = rm.GetString("Common.Paste")
        mnuDelete.Text = rm.GetString("Common.Delete")

        ' The Korean locale gets a font with Hangul glyphs; every other locale uses Arial.
        If LocaleInfo = Locale_enum.Korean Then
            Me.Font = New Font("맑은 고딕", 10)
        Else
            Me.Font = New Font("Arial", 10)
        End If
    End Sub
End Class
