' Passes the command-line arguments of each later launch to the already running main window, when
' that window is a frmMain.
Imports Microsoft.VisualBasic.ApplicationServices

Namespace My

    Partial Friend Class MyApplication

        Private Sub MyApplication_StartupNextInstance(sender As Object, e As StartupNextInstanceEventArgs) Handles Me.StartupNextInstance
            Dim mainWindow As Form = My.Application.MainForm
            ' The exact type match skips subclasses of frmMain; any other main form silently
            ' ignores the new arguments.
            If mainWindow.GetType() Is GetType(Global.JalreLia.frmMain) Then DirectCast(mainWindow, Global.JalreLia.frmMain).NewArgumentsReceived(e.CommandLine.ToArray())
        End Sub

    End Class

End Namespace
