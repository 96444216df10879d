Imports System.Windows.Forms
Imports NAudio.CoreAudioApi

<Collection("MainForm")>
Public Class DialogsTests
    Shared Sub New()
        ' frmMain's start keeps its config, playlist and settings under the user's folders.
        Dim Home = Path.Combine(Path.GetTempPath(), "DialogsTests-" & Guid.NewGuid().ToString())
        For Each v In {"HOME", "XDG_CONFIG_HOME", "XDG_DATA_HOME"}
            Environment.SetEnvironmentVariable(v, Path.Combine(Home, v))
        Next
    End Sub

    Private Shared Function Endpoint() As AudioEndpointVolume
        Return New MMDeviceEnumerator().GetDefaultAudioEndpoint(DataFlow.Render, Role.Multimedia).AudioEndpointVolume
    End Function

    ''' <summary>Shows the dialog modally; answer runs once in its message loop.</summary>
    Private Shared Function ShowAndAnswer(dlg As Form, answer As Action) As DialogResult
        Using t As New Timer With {.Interval = 50}
            AddHandler t.Tick, Sub()
                                   t.Stop()
                                   answer()
                               End Sub
            t.Start()
            Return dlg.ShowDialog()
        End Using
    End Function

    <Fact>
    Public Sub YesOrNoReturnsTheButtonPressed()
        Using f As New frmYesOrNo
            Using t As New Timer With {.Interval = 50, .Enabled = True}
                AddHandler t.Tick, Sub() f.ButtonNo.PerformClick()
                Assert.Equal(DialogResult.No, f.ShowMessage("Clear?", "Confirm Clear", Nothing))
            End Using
            Assert.Equal("Clear?", f.LabelMessage.Text)
        End Using
    End Sub

    <Fact>
    Public Sub SetupSavesTheChoicesAndReportsWhatChanged()
        mCommon.cConfig = New Config(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString(), "Config.xml"))
        Using dlg As New DialogSetupConfig
            Assert.Equal(DialogResult.OK, ShowAndAnswer(dlg, Sub()
                                                                 dlg.RadioButtonNetwork.Checked = True
                                                                 dlg.CheckBoxMediaServer.Checked = True
                                                                 dlg.OK_Button.PerformClick()
                                                             End Sub))
            Assert.True(dlg.isSoundOutputChanged)
            Assert.False(dlg.isDSDPlaybackMethodChanged)
            Dim saved As New Config(mCommon.cConfig.ConfigFilename)
            saved.Load()
            Assert.Equal(Config.SoundOutputEnum.LocalNetwork, saved.an.SoundOutput)
            Assert.True(saved.an.EnableMediaServer)

            ' Opened again, it shows the saved setup; changing only the DSD method reports only that.
            Dim shownOutput As Boolean
            ShowAndAnswer(dlg, Sub()
                                   shownOutput = dlg.RadioButtonNetwork.Checked
                                   dlg.RadioButtonDSDtoPCM.Checked = True
                                   dlg.OK_Button.PerformClick()
                               End Sub)
            Assert.True(shownOutput)
            Assert.False(dlg.isSoundOutputChanged)
            Assert.True(dlg.isDSDPlaybackMethodChanged)
        End Using
    End Sub

    <Fact>
    Public Sub MasterVolumeWindowSetsTheEndpointLevelAndMute()
        Dim endpoint = DialogsTests.Endpoint()
        endpoint.MasterVolumeLevelScalar = 0.5F
        endpoint.Mute = False
        Using f As New frmMasterVolume
            f.Show()
            Assert.Equal("50%", f.LabelVolume.Text)
            ' The 375-pixel box has 71 segments: > is one, >> is three.
            f.ButtonVolumeUp_Large.PerformClick()
            f.ButtonVolumeDown.PerformClick()
            Assert.Equal(0.5 + 2 / 71, endpoint.MasterVolumeLevelScalar, 4)
            Assert.Equal("53%", f.LabelVolume.Text)
            f.CheckBoxMute.Checked = True
            Assert.True(endpoint.Mute)
        End Using
    End Sub
End Class
