''' <summary>
''' Collects debug text lines from any caller into the shared list PlaybackDebugMessage and lets a
''' timer copy them into the rich text box, which is then scrolled to the end. Load creates the list
''' if it is still Nothing and starts the timer. Add and AddText queue lines under a lock, and the
''' timer empties the list under the same lock.
''' </summary>
Public Class frmDebugAudio

    Private Const WM_VSCROLL = &H115
    Private Const SB_BOTTOM = 7

    Private Declare Auto Function SendMessage Lib "user32.dll" (ByVal hwnd As IntPtr, ByVal wMsg As Int32, ByVal wParam As Int32, ByVal lParam As Int32) As Int32

    Private Sub GoEnd()
        ' Sends WM_VSCROLL with SB_BOTTOM so the box shows its last line.
        SendMessage(RTB.Handle, WM_VSCROLL, SB_BOTTOM, 0)
    End Sub

    Public Sub Add(message As String)
        ' While the update box is unchecked, the message is dropped, not kept for later.
        If CheckBoxUpdate.Checked = False Then Exit Sub
        SyncLock PlaybackDebugMessage
            PlaybackDebugMessage.Add(message)
        End SyncLock
    End Sub

    Public Sub AddText(ObjectName As String, message As String)
        If CheckBoxUpdate.Checked = False Then Exit Sub
        SyncLock PlaybackDebugMessage
            PlaybackDebugMessage.Add(ObjectName & ":" & message)
        End SyncLock
    End Sub

    Private Sub ButtonClearText_Click(sender As Object, e As EventArgs) Handles ButtonClearText.Click
        RTB.Text = ""
    End Sub

    Private Sub TimerCheckMessage_Tick(sender As Object, e As EventArgs) Handles TimerCheckMessage.Tick
        Dim i As Integer
        SyncLock PlaybackDebugMessage
            ' Exit Sub inside SyncLock still releases the lock, and skips the scroll when nothing
            ' arrived.
            If PlaybackDebugMessage.Count = 0 Then Exit Sub
            For i = 0 To PlaybackDebugMessage.Count - 1
                RTB.AppendText(PlaybackDebugMessage(i) & ControlChars.NewLine)
            Next i
            ' Clearing before the lock is released means a line added during the copy is neither
            ' lost nor shown twice.
            PlaybackDebugMessage.Clear()
        End SyncLock
        GoEnd()
    End Sub

    Private Sub frmDebug_Load(sender As Object, e As EventArgs) Handles Me.Load
        RTB.Text = ""
        If PlaybackDebugMessage Is Nothing Then PlaybackDebugMessage = New List(Of String)
        TimerCheckMessage.Enabled = True
        TimerCheckMessage.Start()
    End Sub

End Class
