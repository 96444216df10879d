' Waits for a folder to become reachable by polling it on a timer while counting down a timeout.
' The caller sets the path and timeout through WaitDriveReady, and Load then starts the timer.
' Each tick closes with OK once the directory exists; otherwise it refreshes the message and
' subtracts the interval. It closes with Cancel at zero or when the Cancel button is clicked.
Imports System.IO

Public Class frmWaitFolderReady
    Dim AccessPath As String
    Dim AccessTimeOutInSec As Double

    Private Sub DisplayMessage()
        LabelFolderName.Text = AccessPath
        LabelErrMessage.Text = rm.GetString("frmWaitFolderReady.CantAccessFolder")
        LabelMessage.Text = String.Format(rm.GetString("frmWaitFolderReady.TryToConnect"), Int(AccessTimeOutInSec))
    End Sub
    ''' <summary>
    ''' Must be called before the form loads, because Load displays these values and starts polling.
    ''' </summary>
    Public Sub WaitDriveReady(Path As String, TimeOutInSec As Integer)
        AccessPath = Path
        AccessTimeOutInSec = TimeOutInSec
    End Sub

    Private Sub Cancel_Button_Click(sender As Object, e As EventArgs) Handles Cancel_Button.Click
        TimerStop()

        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
    Private Sub tmrTimer_Tick(sender As Object, e As EventArgs) Handles tmrTimer.Tick
        If System.IO.Directory.Exists(AccessPath) Then
            TimerStop()
            Me.DialogResult = DialogResult.OK
            Me.Close()
            Exit Sub
        End If


        Call DisplayMessage()


        ' With a 500 ms interval and a 10 second timeout, about 20 ticks pass before Cancel; the
        ' message shows the whole seconds left before this decrement.
        AccessTimeOutInSec -= tmrTimer.Interval / 1000

        If AccessTimeOutInSec <= 0 Then
            TimerStop()
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
        Else

        End If
    End Sub
    Private Sub TimerStop()
        tmrTimer.Stop()
        tmrTimer.Enabled = False
    End Sub

    Private Sub frmWaitDriveReady_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Text = rm.GetString("frmWaitFolderReady.WaitingForFolderConnection")

        Me.Show()
        DisplayMessage()

        tmrTimer.Enabled = True
        tmrTimer.Start()
    End Sub

    ''' <summary>
    ''' Stops polling on every close path, including closing from the title bar.
    ''' </summary>
    Private Sub frmWaitFolderReady_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        TimerStop()
    End Sub
End Class
