Imports System.Windows.Forms
Imports NAudio.CoreAudioApi

''' <summary>
''' Joins the MainForm collection, which MainFormTests defines with parallelization off, so these
''' tests never run beside the main-window tests that set the same process-wide environment
''' variables and write the same config.
''' </summary>
<Collection("MainForm")>
Public Class DialogsTests
    ''' <summary>
    ''' Runs once before the class is first used and points HOME and the XDG folders at a fresh
    ''' temporary root, so the frmMain started here reads and writes only under it. The variables
    ''' are process-wide, so MainFormTests' shared constructor, which sets the same three, changes
    ''' them for both classes.
    ''' </summary>
    Shared Sub New()
        ' frmMain's start keeps its config, playlist and settings under the user's folders.
        Dim Home = Path.Combine(Path.GetTempPath(), "DialogsTests-" & Guid.NewGuid().ToString())
        ' Each variable gets its own subfolder named after it, e.g.
        ' <temp>/DialogsTests-<guid>/XDG_CONFIG_HOME.
        For Each v In {"HOME", "XDG_CONFIG_HOME", "XDG_DATA_HOME"}
            Environment.SetEnvironmentVariable(v, Path.Combine(Home, v))
        Next
    End Sub

    ''' <summary>
    ''' A config in its own file that keeps the UPnP servers and SSDP on this machine: tests running
    ''' at the same time share cConfig.
    ''' </summary>
    Private Shared Function LocalConfig(filename As String) As Config
        ' Built from the file name without a Load, so every other value keeps its default; the
        ' caller decides whether to Save it or to install it as the shared config.
        Dim c As New Config(filename)
        c.Values.UPnPServerAddress = "127.0.0.1"
        c.Values.SSDPMulticastAddress = "127.0.0.1"
        Return c
    End Function

    ''' <summary>The main window started as the program starts it; Dispose, unlike Close, does not end the process.</summary>
    Private Shared Function StartMainForm() As frmMain
        LocalConfig(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "JalreLia", "Config.xml")).Save()
        Dim f As New frmMain
        ' Show rather than ShowDialog, so the call returns at once and the test drives the open
        ' window; the caller must dispose it.
        f.Show()
        Return f
    End Function

    Private Shared Function Endpoint() As AudioEndpointVolume
        ' Enumerates the devices anew on each call and returns the volume control of the default
        ' playback endpoint.
        Return New MMDeviceEnumerator().GetDefaultAudioEndpoint(DataFlow.Render, Role.Multimedia).AudioEndpointVolume
    End Function

    ''' <summary>Shows the dialog modally; answer runs once in its message loop.</summary>
    Private Shared Function ShowAndAnswer(dlg As Form, answer As Action) As DialogResult
        ' A Windows Forms timer ticks on this thread, so its first tick, 50 ms after Start, is
        ' handled by the dialog's modal loop; answer must close the dialog, or ShowDialog never
        ' returns.
        Using t As New Timer With {.Interval = 50}
            AddHandler t.Tick, Sub()
                                   ' Stopped before answer runs, so a slow answer cannot be
                                   ' entered a second time by a later tick.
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
            ' Enabled on creation, so the tick comes while ShowMessage is blocked in its modal
            ' loop and presses No there.
            Using t As New Timer With {.Interval = 50, .Enabled = True}
                AddHandler t.Tick, Sub() f.ButtonNo.PerformClick()
                Assert.Equal(DialogResult.No, f.ShowMessage("Clear?", "Confirm Clear", Nothing))
            End Using
            ' The form is only hidden when the dialog ends and is disposed at End Using, so its
            ' label can still be read.
            Assert.Equal("Clear?", f.LabelMessage.Text)
        End Using
    End Sub

    <Fact>
    Public Sub SetupSavesTheChoicesAndReportsWhatChanged()
        ' The dialog works on the shared mCommon.cConfig, so the test installs one backed by a
        ' file in a new temporary folder before opening it.
        mCommon.cConfig = LocalConfig(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString(), "Config.xml"))
        Using dlg As New DialogSetupConfig
            Assert.Equal(DialogResult.OK, ShowAndAnswer(dlg, Sub()
                                                                 dlg.RadioButtonNetwork.Checked = True
                                                                 dlg.CheckBoxMediaServer.Checked = True
                                                                 dlg.OK_Button.PerformClick()
                                                             End Sub))
            ' The two flags compare the choices made on OK with those shown when the dialog
            ' opened: output changed, DSD method not.
            Assert.True(dlg.isSoundOutputChanged)
            Assert.False(dlg.isDSDPlaybackMethodChanged)
            ' Read back from the file through a new Config, proving that OK saved the choices and
            ' did not only change them in memory.
            Dim saved As New Config(mCommon.cConfig.ConfigFilename)
            saved.Load()
            Assert.Equal(Config.SoundOutputEnum.LocalNetwork, saved.Values.SoundOutput)
            Assert.True(saved.Values.EnableMediaServer)

            ' Opened again, it shows the saved setup; changing only the DSD method reports only that.
            Dim shownOutput As Boolean
            ' The same dialog instance is shown again; shownOutput is read before anything is
            ' touched, so it records what the dialog loaded on opening.
            ShowAndAnswer(dlg, Sub()
                                   shownOutput = dlg.RadioButtonNetwork.Checked
                                   dlg.RadioButtonDSDtoPCM.Checked = True
                                   dlg.OK_Button.PerformClick()
                               End Sub)
            Assert.True(shownOutput)
            ' Measured against the second opening only, so the network output chosen the first
            ' time no longer counts as a change.
            Assert.False(dlg.isSoundOutputChanged)
            Assert.True(dlg.isDSDPlaybackMethodChanged)
        End Using
    End Sub

    <Fact>
    Public Sub MasterVolumeWindowSetsTheEndpointLevelAndMute()
        ' Qualified with the class name because the local endpoint, VB being case-insensitive,
        ' hides the function within this method.
        Dim endpoint = DialogsTests.Endpoint()
        endpoint.MasterVolumeLevelScalar = 0.5F
        endpoint.Mute = False
        Using f As New frmMasterVolume
            f.Show()
            Assert.Equal("50%", f.LabelVolume.Text)
            ' The 375-pixel box has 71 segments: > is one, >> is three.
            f.ButtonVolumeUp_Large.PerformClick()
            f.ButtonVolumeDown.PerformClick()
            ' Worked example: one >> and one < move 3 - 1 = 2 of 71 segments, 0.5 + 2/71 ≈
            ' 0.52817, compared to four decimal places.
            Assert.Equal(0.5 + 2 / 71, endpoint.MasterVolumeLevelScalar, 4)
            ' 52.817% is shown rounded as 53%.
            Assert.Equal("53%", f.LabelVolume.Text)
            f.CheckBoxMute.Checked = True
            ' The checkbox writes straight through to the endpoint's mute.
            Assert.True(endpoint.Mute)
        End Using
    End Sub

    <Fact>
    Public Sub MainWindowVolumeBarButtonsAndMouseSetTheEndpointLevel()
        ' Here Endpoint is the function, since no local shadows it; each use fetches a new
        ' endpoint object.
        Endpoint.MasterVolumeLevelScalar = 0.5F
        Using f = StartMainForm()
            Assert.Equal("Volume Control (50%)", f.GroupBoxVolumeControl.Text)
            ' The 370-pixel box has 70 segments: + is one, a click left of the level pages down three.
            f.ButtonVolumeUp.PerformClick()
            ' OnMouseDown is protected, so it is called through reflection on Control; the
            ' PictureBox's MouseDown handlers then run as for a real left click at x = 5, y = 10.
            GetType(Control).GetMethod("OnMouseDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                Invoke(f.PictureBoxVolume, {New MouseEventArgs(MouseButtons.Left, 1, 5, 10, 0)})
            ' Worked example: +1 then -3 of 70 segments gives 0.5 + 1/70 - 3/70 = 0.5 - 2/70 ≈
            ' 0.47143.
            Assert.Equal(0.5 - 2 / 70, Endpoint.MasterVolumeLevelScalar, 4)

            ' A double-click opens the master volume window; the bar follows what it sets.
            Using t As New Timer With {.Interval = 50, .Enabled = True}
                ' The timer is disposed as soon as Invoke returns, so this tick has to fire while
                ' the double-click handler is still inside the master volume window's dialog loop.
                AddHandler t.Tick, Sub()
                                       t.Stop()
                                       ' Single also checks that exactly one such window is open.
                                       Dim w = Application.OpenForms.OfType(Of frmMasterVolume).Single()
                                       w.ButtonVolumeDown_Large.PerformClick()
                                       w.Close()
                                   End Sub
                GetType(Control).GetMethod("OnMouseDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                    Invoke(f.PictureBoxVolume, {New MouseEventArgs(MouseButtons.Left, 2, 5, 10, 0)})
            End Using
            ' Worked example: the window's >> takes three of its own 71 segments, 0.47143 - 3/71 ≈
            ' 0.42918.
            Assert.Equal(0.5 - 2 / 70 - 3 / 71, Endpoint.MasterVolumeLevelScalar, 4)
            ' 42.918% is shown rounded as 43%, so the main window's bar has taken up the level set
            ' in the other window.
            Assert.Equal("Volume Control (43%)", f.GroupBoxVolumeControl.Text)
        End Using
    End Sub

    <Fact>
    Public Sub InternetRadioPlaysTheChosenStation()
        Dim wav = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".wav")
        ' A 44-byte WAV header written by hand: RIFF size 36 + data, a 16-byte PCM fmt chunk
        ' (format 1, 2 channels, 44100 Hz, 176400 bytes a second, block of 4, 16 bits), then
        ' 176400 zero bytes, one second of silence.
        Using w As New BinaryWriter(File.Create(wav))
            Dim dataBytes = 44100 * 4
            w.Write("RIFF".ToCharArray()) : w.Write(36 + dataBytes) : w.Write("WAVEfmt ".ToCharArray())
            w.Write(16) : w.Write(1S) : w.Write(2S) : w.Write(44100) : w.Write(44100 * 4) : w.Write(4S) : w.Write(16S)
            w.Write("data".ToCharArray()) : w.Write(dataBytes) : w.Write(New Byte(dataBytes - 1) {})
        End Using
        Using f = StartMainForm()
            ' The menu shows the radio window without blocking, since PerformClick returns while
            ' the window is still open and found in OpenForms.
            f.InternetRadioToolStripMenuItem.PerformClick()
            Dim radio = Application.OpenForms.OfType(Of frmInternetRadio).Single()
            radio.TextBoxName.Text = "Local"
            radio.TextBoxURL.Text = New Uri(wav).AbsoluteUri
            radio.ButtonAdd.PerformClick()
            radio.ListBoxChannel.SelectedIndex = 0
            radio.ButtonPlay.PerformClick()
            Assert.True(f.AudioPlayer.Playing)
            ' The player reports the URI as given, not a local path.
            Assert.Equal(New Uri(wav).AbsoluteUri, f.AudioPlayer.GetCurrentPlayingFilename)
            Dim sw = Stopwatch.StartNew()
            ' Pumps messages for up to 5 s until the position passes 0.2, because playback
            ' advances only while this thread handles messages; CUrrentPosition is used as it is
            ' named.
            Do Until f.AudioPlayer.CUrrentPosition > 0.2 OrElse sw.ElapsedMilliseconds > 5000
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            Loop
            Assert.True(f.AudioPlayer.CUrrentPosition > 0.2)
            ' The player is stopped and closed and the radio window disposed here, before the main
            ' window is disposed at End Using.
            f.StopAudio()
            f.AudioPlayer.Closing()
            radio.Dispose()
        End Using
    End Sub

    <Fact>
    Public Sub AnIconOfAnEarlierScanThatComesAfterRescanClearedTheRowsIsDropped()
        Using search As New frmUPnpSearchDevice
            ' The reader's late ReadComplete for row 0 of the scan before.
            GetType(frmUPnpSearchDevice).GetMethod("AsyncImageReader_ReadComplete", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).
                Invoke(search, {New Drawing.Bitmap(32, 32), New Uri("http://127.0.0.1:9/icon.png"), 0})
            ' With no rows left, the stale icon must neither add a row nor land on another one.
            Assert.Equal(0, search.PlayerList.Items.Count)
        End Using
    End Sub
End Class
