Imports System.Windows.Forms
Imports NAudio.CoreAudioApi

Public Class DialogsTests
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
End Class
