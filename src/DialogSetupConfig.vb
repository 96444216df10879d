''' <summary>
''' The Setup menu's dialog: sound output, DSD playback method, and whether the Media Renderer and
''' Media Server start with the program. OK saves the choices in cConfig.
''' </summary>
Public Class DialogSetupConfig

    ''' <summary>
    ''' Set by OK: whether the choice differs from the setup in force when the dialog opened.
    ''' </summary>
    Public isSoundOutputChanged As Boolean = False
    Public isDSDPlaybackMethodChanged As Boolean = False

    Private Sub DialogSetupConfig_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        With cConfig.Values
            RadioButtonDirectSound.Checked = (.SoundOutput = Config.SoundOutputEnum.DirectSoundLongBuffer)
            RadioButtonWasapi.Checked = (.SoundOutput = Config.SoundOutputEnum.WasapiExclusive)
            RadioButtonNetwork.Checked = (.SoundOutput = Config.SoundOutputEnum.LocalNetwork)
            RadioButtonDoP.Checked = (.DSDPlaybackMethod = Config.DSDPlaybackMethodEnum.DoP)
            RadioButtonDSDtoPCM.Checked = (.DSDPlaybackMethod = Config.DSDPlaybackMethodEnum.DSDtoPCM)
            CheckBoxMediaRenderer.Checked = .EnableMediaRenderer
            CheckBoxMediaServer.Checked = .EnableMediaServer
        End With
    End Sub

    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click
        Dim SoundOutput As Config.SoundOutputEnum = Config.SoundOutputEnum.DirectSoundLongBuffer
        If RadioButtonWasapi.Checked Then SoundOutput = Config.SoundOutputEnum.WasapiExclusive
        If RadioButtonNetwork.Checked Then SoundOutput = Config.SoundOutputEnum.LocalNetwork
        Dim DSDPlaybackMethod As Config.DSDPlaybackMethodEnum =
            If(RadioButtonDoP.Checked, Config.DSDPlaybackMethodEnum.DoP, Config.DSDPlaybackMethodEnum.DSDtoPCM)

        With cConfig.Values
            isSoundOutputChanged = (SoundOutput <> .SoundOutput)
            isDSDPlaybackMethodChanged = (DSDPlaybackMethod <> .DSDPlaybackMethod)
            .SoundOutput = SoundOutput
            .DSDPlaybackMethod = DSDPlaybackMethod
            .EnableMediaRenderer = CheckBoxMediaRenderer.Checked
            .EnableMediaServer = CheckBoxMediaServer.Checked
        End With
        cConfig.Save()

        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(sender As Object, e As EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
End Class
