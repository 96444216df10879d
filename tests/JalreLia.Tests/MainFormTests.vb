Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports System.Drawing

''' <summary>
''' DialogsTests and MainFormTests share this collection name, so their tests run one at a time and
''' never share the process-wide environment and config at once.
''' </summary>
<CollectionDefinition("MainForm", DisableParallelization:=True)>
Public Class MainFormCollection
End Class

''' <summary>
''' The main window as the program runs it: frmMain in a message loop on an STA thread under Xvfb,
''' driven through its buttons, menus and handlers. The user's folders point at a temporary folder,
''' so the config, AutoSave.pls and the settings stay there; the stand-in sound device appends what
''' it plays to JALRELIA_SOUND_CAPTURE.
''' </summary>
<Collection("MainForm")>
Public Class MainFormTests
    Implements IDisposable
    ''' <summary>
    ''' Shared, so every test of the class uses one temporary root; the initializer runs before the
    ''' shared constructor's body, which uses it.
    ''' </summary>
    Private Shared ReadOnly Home As String = Path.Combine(Path.GetTempPath(), "MainFormTests-" & Guid.NewGuid().ToString())
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own music folder and capture
    ''' file inside Home.
    ''' </summary>
    Private ReadOnly Dir As String = Path.Combine(Home, "music-" & Guid.NewGuid().ToString())
    ''' <summary>
    ''' Inside Dir, so the Dispose after each test deletes it together with the test's WAV files.
    ''' </summary>
    Private ReadOnly CaptureFile As String = Path.Combine(Dir, "capture.raw")

    Shared Sub New()
        For Each v In {"HOME", "XDG_CONFIG_HOME", "XDG_DATA_HOME"}
            Environment.SetEnvironmentVariable(v, Path.Combine(Home, v))
        Next
    End Sub

    Public Sub New()
        Directory.CreateDirectory(Dir)
        ' Set for each test before any frmMain exists, so the sound device writes to this test's
        ' own file.
        Environment.SetEnvironmentVariable("JALRELIA_SOUND_CAPTURE", CaptureFile)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Runs after each test: clears the capture variable, then deletes Dir and everything in
        ' it.
        Environment.SetEnvironmentVariable("JALRELIA_SOUND_CAPTURE", Nothing)
        Directory.Delete(Dir, True)
    End Sub

#Region "Helpers"
    ''' <summary>Runs the steps on a shown frmMain inside its message loop, then closes it.</summary>
    Private Sub RunForm(steps As Action(Of frmMain))
        ' Holds the first exception from the steps, the window's message handlers, or the form's
        ' construction and loop.
        Dim err As Exception = Nothing
        ' The form needs its own thread because Application.Run blocks, and that thread must be
        ' STA for Windows Forms.
        Dim t As New Thread(
            Sub()
                Try
                    ' Without a handler Mono closes every window on an exception in a window message.
                    AddHandler Application.ThreadException, Sub(o, ea) If err Is Nothing Then err = ea.Exception
                    Dim f As New frmMain
                    ' EndProgram ends the process when Application.MessageLoop is False, which Mono
                    ' reports after any modal dialog; Application.Run ends with the form anyway.
                    GetType(Form).GetEvent("FormClosed").RemoveEventHandler(f, [Delegate].CreateDelegate(GetType(FormClosedEventHandler), f, "frmMain_FormClosed"))
                    ' Shown fires once the window is first shown; BeginInvoke queues the steps so
                    ' they run from the message loop after Shown has returned, not inside it.
                    AddHandler f.Shown, Sub() f.BeginInvoke(New MethodInvoker(
                        Sub()
                            Try
                                steps(f)
                            Catch ex As Exception
                                err = ex
                            End Try
                            ' Closed even after a failure, so Application.Run returns and the
                            ' thread ends.
                            f.Close()
                        End Sub))
                    ' Blocks until f closes, handling the window's messages meanwhile.
                    Application.Run(f)
                Catch ex As Exception
                    If err Is Nothing Then err = ex
                End Try
            End Sub)
        ' The apartment must be set before Start.
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        ' A step that hangs leaves the window open; after 60 s the test fails with this message
        ' instead of waiting forever.
        Assert.True(t.Join(60000), "the window did not close")
        ' Thrown again on the test thread with its original stack trace, so xUnit reports the real
        ' failure.
        If err IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(err).Throw()
    End Sub

    ''' <summary>
    ''' The steps run on the window's own thread, so time must pass while handling messages, or
    ''' timers and queued calls never run; used where only time, not a condition, is awaited.
    ''' </summary>
    Private Shared Sub Pump(ms As Integer)
        Dim sw = Stopwatch.StartNew()
        Do
            Application.DoEvents()
            Thread.Sleep(5)
        Loop While sw.ElapsedMilliseconds < ms
    End Sub

    ''' <summary>
    ''' Checks cond between message pumps; Assert.Fail throws out of the steps, and RunForm passes
    ''' it on to the test.
    ''' </summary>
    Private Shared Sub WaitFor(cond As Func(Of Boolean), what As String, Optional ms As Integer = 5000)
        Dim sw = Stopwatch.StartNew()
        Do Until cond()
            If sw.ElapsedMilliseconds > ms Then Assert.Fail("timed out waiting for " & what)
            Application.DoEvents()
            Thread.Sleep(5)
        Loop
    End Sub

    Private Shared Function CallPrivate(f As frmMain, name As String, ParamArray args As Object()) As Object
        ' Picks the first method with this name and this many parameters, so the arguments must
        ' suit that overload; exceptions come back wrapped in TargetInvocationException.
        Dim m = GetType(frmMain).GetMethods(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).
            First(Function(x) x.Name = name AndAlso x.GetParameters().Length = args.Length)
        Return m.Invoke(f, args)
    End Function

    Private Shared Function Field(Of T)(f As frmMain, name As String) As T
        ' Reads an instance field that is not public, such as the playlist list or the UPnP
        ' objects the form keeps.
        Return CType(GetType(frmMain).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f), T)
    End Function

    Private Shared Function Titles(f As frmMain) As String()
        ' Subitem 1 is the title column; rows are taken in the order of the Items collection.
        Return f.ListView.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text).ToArray()
    End Function

    ''' <summary>The title found at each row's place in the title column, as a click there finds it.</summary>
    Private Shared Function ShownTitles(f As frmMain) As String()
        ' Hit-tests just past the first column's width and 3 pixels into each row, so the result
        ' follows what is drawn where, not only the Items order; a miss gives Nothing.
        Return f.ListView.Items.Cast(Of ListViewItem).Select(Function(i) f.ListView.HitTest(f.ListView.Columns(0).Width + 5, i.Bounds.Y + 3).SubItem?.Text).ToArray()
    End Function

    ''' <summary>The titles that PlayListFilepath holds, in its order.</summary>
    Private Shared Function PlaylistTitles(f As frmMain) As String()
        ' Comparing this with Titles or ShownTitles checks that the backing list and the view stay
        ' in step.
        Return Field(Of List(Of String))(f, "PlayListFilepath").Select(Function(e) PlaylistFormatter.Decode(e).Title).ToArray()
    End Function

    Private Shared Sub DropFiles(f As frmMain, ParamArray paths As String())
        ' The same data a file drop from a file manager carries: an array of paths under the
        ' FileDrop format.
        Dim data As New DataObject(DataFormats.FileDrop, paths)
        ' The drop handler is called directly with a Copy effect, as a drop of outside files
        ' arrives.
        CallPrivate(f, "ListViewDragDrop", f.ListView, New DragEventArgs(data, 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
    End Sub

    ''' <summary>Answers the next frmYesOrNo that opens.</summary>
    Private Shared Sub AnswerNextQuestion(answer As DialogResult)
        ' Its ticks are handled by the question's modal loop; setting DialogResult closes that
        ' dialog. The timer keeps ticking until a question has been seen.
        Dim tm As New Windows.Forms.Timer With {.Interval = 50}
        AddHandler tm.Tick, Sub()
                                For Each q In Application.OpenForms.OfType(Of frmYesOrNo).ToList()
                                    q.DialogResult = answer
                                    tm.Stop()
                                Next
                            End Sub
        tm.Start()
    End Sub

    ''' <summary>
    ''' Answers the next file dialog of this title with the given name, as typed into its file name box.
    ''' </summary>
    Private Shared Sub AnswerNextFileDialog(title As String, fileName As String)
        Dim tm As New Windows.Forms.Timer With {.Interval = 50}
        AddHandler tm.Tick, Sub()
                                ' Finds the visible form with this title among the open forms,
                                ' where the file dialog appears as an ordinary Form whose controls
                                ' can be driven.
                                For Each d In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Text = title AndAlso x.Visible).ToList()
                                    tm.Stop()
                                    ' The file name box is the first control whose type is exactly
                                    ' ComboBox (not a subclass) with the editable DropDown style.
                                    Dim box = AllControls(d).OfType(Of ComboBox).First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown)
                                    box.Text = fileName
                                    ' Typing a name and pressing the accept button is how the
                                    ' dialog takes the file.
                                    CType(d.AcceptButton, Button).PerformClick()
                                Next
                            End Sub
        tm.Start()
    End Sub

    Private Shared Function AllControls(c As Control) As IEnumerable(Of Control)
        ' Depth first, each control before its own children.
        Return c.Controls.Cast(Of Control).SelectMany(Function(x) {x}.Concat(AllControls(x)))
    End Function

    ''' <summary>
    ''' Runs the steps with the saved setup changed as given and the UPnP addresses on 127.0.0.1;
    ''' the setup that was saved before is put back afterwards.
    ''' </summary>
    Private Shared Sub WithSetup(change As Action(Of Config.ConfigValues_type), steps As Action)
        ' The program's config file under the XDG_CONFIG_HOME that the shared constructor set.
        Dim configFile = Path.Combine(Home, "XDG_CONFIG_HOME", "JalreLia", "Config.xml")
        Directory.CreateDirectory(Path.GetDirectoryName(configFile))
        ' The bytes of the earlier config, or Nothing if there was none, so the Finally below can
        ' put back exactly what was there.
        Dim saved = If(File.Exists(configFile), File.ReadAllBytes(configFile), Nothing)
        Dim setup As New Config(configFile)
        ' Loaded first so settings left by earlier runs, such as the repeat state, are kept apart
        ' from the change.
        setup.Load()
        setup.Values.UPnPServerAddress = "127.0.0.1"
        setup.Values.SSDPMulticastAddress = "127.0.0.1"
        change(setup.Values)
        ' Saved before the steps, since the frmMain they create reads its config at start.
        setup.Save()
        Try
            steps()
        Finally
            ' Runs even when the steps fail: the earlier file comes back, or the new one is
            ' removed.
            If saved Is Nothing Then File.Delete(configFile) Else File.WriteAllBytes(configFile, saved)
        End Try
    End Sub

    ''' <summary>Writes a stereo 16-bit WAV file of noise and returns its PCM bytes.</summary>
    Private Function WriteWav(file As String, seconds As Double) As Byte()
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        ' Four bytes a stereo 16-bit frame: one second is 44100 * 4 = 176400 bytes.
        Dim pcm = New Byte(CInt(44100 * seconds) * 4 - 1) {}
        ' Seeded with the path's length, so one path always gets the same noise; noise makes a
        ' slice of a track easy to find in the capture.
        Call New Random(file.Length).NextBytes(pcm)
        Using w As New NAudio.Wave.WaveFileWriter(file, New NAudio.Wave.WaveFormat(44100, 16, 2))
            w.Write(pcm, 0, pcm.Length)
        End Using
        Return pcm
    End Function

    Private Function Captured() As Byte()
        ' OpenOrCreate makes a missing capture read as empty; FileShare.ReadWrite lets the sound
        ' device keep appending while the file is read.
        Using fs As New FileStream(CaptureFile, FileMode.OpenOrCreate, FileAccess.Read, FileShare.ReadWrite), m As New MemoryStream()
            fs.CopyTo(m)
            Return m.ToArray()
        End Using
    End Function

    Private Shared Function IndexOf(hay As Byte(), needle As Byte()) As Integer
        ' Returns the first offset where needle occurs whole in hay, or -1; when needle is longer
        ' than hay the loop does not run.
        For i = 0 To hay.Length - needle.Length
            ' Checks the first byte before comparing the rest.
            If hay(i) = needle(0) AndAlso hay.Skip(i).Take(needle.Length).SequenceEqual(needle) Then Return i
        Next
        Return -1
    End Function
#End Region

    <Fact>
    Public Sub StartRestoresWindowReloadsLastPlaylistAndPlaysArguments()
        Dim first = Path.Combine(Dir, "01 First.wav")
        Dim second = Path.Combine(Dir, "other", "02 Second.wav")
        WriteWav(first, 1)
        WriteWav(second, 1)

        RunForm(Sub(f)
                    f.NewPlaylistToolStripMenuItem.PerformClick()
                    ' Dropped on a new playlist, so only this file is in the list the first window
                    ' saves when it closes.
                    DropFiles(f, first)
                    Assert.Equal({"01 First"}, Titles(f))
                    ' Size and place are set away from where the window opened, so the second
                    ' start must restore them from what the first close saved.
                    f.Size = New Size(1000, 720)
                    f.Location = New Point(40, 30)
                End Sub)
        ' The first window's close wrote the playlist to AutoSave.pls under the program's config
        ' folder.
        Assert.True(File.Exists(Path.Combine(Home, "XDG_CONFIG_HOME", "JalreLia", "AutoSave.pls")))

        ' A new frmMain, which must bring back the window size, place and playlist the first one
        ' saved.
        RunForm(Sub(f)
                    Assert.True(f.Visible)
                    Assert.Equal(New Size(1000, 720), f.Size)
                    Assert.Equal(New Point(40, 30), f.Location)
                    Assert.Equal({"01 First"}, Titles(f))

                    ' What the command line and a second launch hand over; a damaged file is left out.
                    File.WriteAllText(Path.Combine(Dir, "bogus.wav"), "not a wav")
                    ' The first path is not a WAV and is left out; the list that remains holds
                    ' only the second file, and playback starts from its first row.
                    f.NewArgumentsReceived({Path.Combine(Dir, "bogus.wav"), second})
                    Assert.Equal({"02 Second"}, Titles(f))
                    WaitFor(Function() f.lblPlayerStatus.Text = "PLAY", "PLAY")
                    Assert.Equal(0, f.PlayingTrackno)
                    Assert.Equal("02 Second", f.lblSongTitle.Text)
                    ' With no album data, the label shows the name of the folder that holds the
                    ' file.
                    Assert.Equal("other", f.lblArtistAndAlbum.Text)
                End Sub)
    End Sub

    <Fact>
    Public Sub PlaylistEditsUndoAndPlsFiles()
        ' A folder of numbered tracks, an album folder with its AlbumnInfo.xml, and a cue sheet.
        Dim album = Path.Combine(Dir, "album")
        ' Named "10 Ten" and "2 Two" so that sorting by number (2 before 10) differs from sorting
        ' by text.
        WriteWav(Path.Combine(album, "10 Ten.wav"), 0.2)
        WriteWav(Path.Combine(album, "2 Two.wav"), 0.2)
        Dim cd = Path.Combine(Dir, "cd")
        WriteWav(Path.Combine(cd, "Track01.wav"), 0.2)
        ' Index 0 of TrackTitle is the empty entry, so "Opening" is track 1 and goes with
        ' Track01.wav.
        Dim info As New AlbumnInfo.AlbumnInfo_Type With {.Artist = "Band", .Title = "Record", .TrackCount = 1, .TrackTitle = {"", "Opening"}}
        Using fs = File.Create(Path.Combine(cd, "AlbumnInfo.xml"))
            Call New Xml.Serialization.XmlSerializer(GetType(AlbumnInfo.AlbumnInfo_Type)).Serialize(fs, info)
        End Using
        Dim live = Path.Combine(Dir, "live")
        WriteWav(Path.Combine(live, "live.wav"), 3)
        Dim cue = Path.Combine(live, "live.cue")
        ' INDEX 00:01:00 is 1 s into the 3 s file, so Intro lasts 1 s and Song 2 s.
        File.WriteAllLines(cue, {"FILE ""live.wav"" WAVE", "  TRACK 01 AUDIO", "    TITLE ""Intro""", "    INDEX 01 00:00:00",
                                 "  TRACK 02 AUDIO", "    TITLE ""Song""", "    INDEX 01 00:01:00"})

        RunForm(
            Sub(f)
                f.NewPlaylistToolStripMenuItem.PerformClick()
                DropFiles(f, cd, album, cue)
                ' The rows come out as the numbered folder, then the album (shown as Artist/Title:
                ' track title), then the cue tracks, which is not the drop order cd, album, cue.
                Dim all = {"2 Two", "10 Ten", "Band/Record: Opening", "Intro", "Song"}
                Assert.Equal(all, Titles(f))
                Assert.Equal({"1", "2", "3", "4", "5"}, f.ListView.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray())
                ' Song's 2 s duration is shown as 00:02.
                Assert.Equal("00:02", f.ListView.Items(4).SubItems(2).Text)
                ' The help label hides once the list has rows.
                Assert.False(f.LabelDragDropHelp.Visible)

                ' A row dragged onto the fourth row lands before it.
                Dim dragged As New List(Of ListViewItem) From {f.ListView.Items(0)}
                ' DragEventArgs carries screen coordinates, so a point 5 by 3 pixels inside the
                ' fourth row is turned into screen space.
                Dim target = f.ListView.PointToScreen(f.ListView.Items(3).Bounds.Location + New Size(5, 3))
                ' A list of rows under this format name is a move within the list rather than a
                ' drop of files.
                CallPrivate(f, "ListViewDragDrop", f.ListView, New DragEventArgs(New DataObject("System.Collections.Generic.List(Of System.Windows.Forms.ListViewItem)", dragged), 0, target.X, target.Y, DragDropEffects.Move, DragDropEffects.Move))
                ' Worked example: "2 Two" leaves index 0 and lands before Intro, so the two rows
                ' after it move up by one.
                Dim moved = {"10 Ten", "Band/Record: Opening", "2 Two", "Intro", "Song"}
                Assert.Equal(moved, ShownTitles(f))
                Assert.Equal(moved, PlaylistTitles(f))
                f.UndoToolStripMenuItem.PerformClick()
                ' Undo and redo both act on the backing list, not only on the view.
                Assert.Equal(all, PlaylistTitles(f))
                f.RedoToolStripMenuItem.PerformClick()
                Assert.Equal(moved, PlaylistTitles(f))

                ' Two rows dragged from above onto the last row land before it, in their order.
                dragged = New List(Of ListViewItem) From {f.ListView.Items(0), f.ListView.Items(1)}
                target = f.ListView.PointToScreen(f.ListView.Items(4).Bounds.Location + New Size(5, 3))
                CallPrivate(f, "ListViewDragDrop", f.ListView, New DragEventArgs(New DataObject("System.Collections.Generic.List(Of System.Windows.Forms.ListViewItem)", dragged), 0, target.X, target.Y, DragDropEffects.Move, DragDropEffects.Move))
                ' Worked example: "10 Ten" and "Band/Record: Opening" leave the top and land
                ' before Song in their order, so "2 Two" and Intro move up.
                Assert.Equal({"2 Two", "Intro", "10 Ten", "Band/Record: Opening", "Song"}, ShownTitles(f))
                Assert.Equal(ShownTitles(f), PlaylistTitles(f))
                f.UndoToolStripMenuItem.PerformClick()
                Assert.Equal(moved, PlaylistTitles(f))

                ' Up and down; the undone drop cannot be redone after this new edit.
                f.ListView.Items(2).Selected = True
                CallPrivate(f, "cmdItemUp_Click", f.cmdItemUp, EventArgs.Empty)
                ' Row 2 is "2 Two"; moving it up swaps it with "Band/Record: Opening".
                Assert.Equal({"10 Ten", "2 Two", "Band/Record: Opening", "Intro", "Song"}, PlaylistTitles(f))
                Assert.Equal(PlaylistTitles(f), ShownTitles(f))
                ' The menu's click handler brings the Redo item's state up to date; after a new
                ' edit the undone drop has no redo.
                CallPrivate(f, "PlaylistToolStripMenuItem_Click", f.PlaylistToolStripMenuItem, EventArgs.Empty)
                Assert.False(f.RedoToolStripMenuItem.Enabled)
                f.ListView.SelectedItems.Clear()
                f.ListView.Items(0).Selected = True
                CallPrivate(f, "cmdItemDown_Click", f.cmdItemDown, EventArgs.Empty)
                ' Row 0, "10 Ten", moved down swaps with "2 Two".
                Assert.Equal({"2 Two", "10 Ten", "Band/Record: Opening", "Intro", "Song"}, PlaylistTitles(f))
                Assert.Equal(PlaylistTitles(f), ShownTitles(f))

                ' View Folder and the vendor link hand the folder and the URL to the desktop's xdg-open.
                Dim bin = Path.Combine(Dir, "bin"), opened = Path.Combine(Dir, "opened.txt")
                Directory.CreateDirectory(bin)
                ' A script that writes each argument on its own line in opened.txt; put first on
                ' PATH, it is found before the system's xdg-open.
                File.WriteAllText(Path.Combine(bin, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" >> '" & opened & "'" & vbLf)
                Process.Start("chmod", "+x """ & Path.Combine(bin, "xdg-open") & """").WaitForExit()
                Dim oldPath = Environment.GetEnvironmentVariable("PATH")
                Environment.SetEnvironmentVariable("PATH", bin & ":" & oldPath)
                Try
                    f.ListView.SelectedItems.Clear()
                    f.ListView.Items(2).Selected = True
                    f.PlaylistOpenFolderInWindowsExplorerToolStripMenuItem.PerformClick()
                    ' The program starts xdg-open as a separate process, so the test waits for the
                    ' line to appear.
                    WaitFor(Function() File.Exists(opened) AndAlso File.ReadAllLines(opened).Length = 1, "xdg-open")
                    CallPrivate(f, "LinkLabel1_LinkClicked", f.LinkLabel1, New LinkLabelLinkClickedEventArgs(f.LinkLabel1.Links(0)))
                    WaitFor(Function() File.Exists(opened) AndAlso File.ReadAllLines(opened).Length = 2, "xdg-open")
                Finally
                    Environment.SetEnvironmentVariable("PATH", oldPath)
                End Try
                ' The folder is cd because row 2 is the album track in that folder; the link opens
                ' the vendor address.
                Assert.Equal({cd, "http://www.vendor.example"}, File.ReadAllLines(opened))

                ' Delete key, Ctrl+A.
                f.ListView.SelectedItems.Clear()
                f.ListView.Items(1).Selected = True
                ' Row 1, "10 Ten", is deleted, and the numbers in the first column are renumbered
                ' from 1.
                CallPrivate(f, "ListView_KeyDown", f.ListView, New KeyEventArgs(Keys.Delete))
                Assert.Equal({"2 Two", "Band/Record: Opening", "Intro", "Song"}, PlaylistTitles(f))
                Assert.Equal({"1", "2", "3", "4"}, f.ListView.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray())
                CallPrivate(f, "ListView_KeyDown", f.ListView, New KeyEventArgs(Keys.A Or Keys.Control))
                Assert.Equal(4, f.ListView.SelectedItems.Count)

                ' .pls: the cue tracks keep their place in the file through save and open.
                Dim pls = Path.Combine(Dir, "list.pls")
                ' The folders the dialogs open in, as remembered from an earlier use: the stand-in
                ' display has no Desktop folder to start in.
                JalreLia.My.MySettings.Default.InitialPlaylistDirectory = Dir
                JalreLia.My.MySettings.Default.InitialAudioFileDirectory = Dir
                ' Set up before the click, because the save dialog is modal and the timer must
                ' answer it from inside its loop.
                AnswerNextFileDialog("Save Playlist File Dialog", pls)
                f.SavePlaylistToolStripMenuItem.PerformClick()
                Assert.True(File.Exists(pls))

                ' Clear asks first: No keeps the list, Yes clears it.
                AnswerNextQuestion(DialogResult.No)
                ' The question blocks until answered; No leaves all four rows.
                f.ButtonClearPLaylist.PerformClick()
                Assert.Equal(4, f.ListView.Items.Count)
                AnswerNextQuestion(DialogResult.Yes)
                f.ButtonClearPLaylist.PerformClick()
                Assert.Equal(0, f.ListView.Items.Count)
                Assert.True(f.LabelDragDropHelp.Visible)
                f.UndoToolStripMenuItem.PerformClick()
                ' Undo brings back the list that Clear emptied.
                Assert.Equal(4, f.ListView.Items.Count)
                f.NewPlaylistToolStripMenuItem.PerformClick()
                ' New playlist empties the four rows without a question, since none is answered
                ' here.
                Assert.Equal(0, f.ListView.Items.Count)

                AnswerNextFileDialog("Open Playlist File Dialog", pls)
                f.OpenPlaylistToolStripMenuItem.PerformClick()
                ' The saved file gives back the same four entries in the same order, the cue
                ' tracks included.
                Assert.Equal({"2 Two", "Band/Record: Opening", "Intro", "Song"}, PlaylistTitles(f))
                Dim song = PlaylistFormatter.Decode(Field(Of List(Of String))(f, "PlayListFilepath")(3))
                Assert.Equal(Path.Combine(live, "live.wav"), song.Filepath)
                ' Song keeps its 1 s start and 2 s length in the file, so it still plays only its
                ' part of live.wav.
                Assert.Equal(1.0, song.StartTime, 3)
                Assert.Equal(2.0, song.Duration, 3)

                AnswerNextFileDialog("Select Audio Files", Path.Combine(album, "10 Ten.wav"))
                f.AddFilesToolStripMenuItem.PerformClick()
                ' Added files go to the end of the list.
                Assert.Equal({"2 Two", "Band/Record: Opening", "Intro", "Song", "10 Ten"}, PlaylistTitles(f))
            End Sub)
    End Sub

    <Fact>
    Public Sub PlaybackButtonsRepeatModesGaplessAndDoPTest()
        Dim pcm As New List(Of Byte())
        Dim files As New List(Of String)
        For Each name In {"1 A.wav", "2 B.wav", "3 C.wav"}
            files.Add(Path.Combine(Dir, "set", name))
            ' Three one-second tracks; their PCM is kept to look for in the capture.
            pcm.Add(WriteWav(files.Last, 1))
        Next

        RunForm(
            Sub(f)
                f.NewPlaylistToolStripMenuItem.PerformClick()
                DropFiles(f, Path.Combine(Dir, "set"))
                ' The repeat mode starts as saved; each click moves on and is saved.
                Do Until f.lblRepeat.Text = "No Repeat"
                    f.cmdRepeat.PerformClick()
                Loop
                f.cmdRepeat.PerformClick()
                Assert.Equal("Repeat One Song", f.lblRepeat.Text)
                ' Repeat One Song is saved as 1 in the shared config.
                Assert.Equal(1, mCommon.cConfig.Values.RepeatState)

                ' Play, pause and resume, next, previous, stop, double-click.
                f.cmdPlay.PerformClick()
                WaitFor(Function() f.lblPlayerStatus.Text = "PLAY", "PLAY")
                Assert.Equal(0, f.PlayingTrackno)
                Assert.Equal("1 A", f.lblSongTitle.Text)
                Assert.Equal("16bit 44.1kHz - PCM", f.lblPCMFormat.Text)
                ' The playing row is shown in bold.
                Assert.True(f.ListView.Items(0).Font.Bold)
                f.cmdPause.PerformClick()
                WaitFor(Function() f.lblPlayerStatus.Text = "PAUSE", "PAUSE")
                Assert.Equal("Resume", f.cmdPause.Text)
                Dim held = f.lblPosition.Text
                Pump(300)
                ' The position stays put while paused, even with 300 ms of messages handled.
                Assert.Equal(held, f.lblPosition.Text)
                f.cmdPause.PerformClick()
                WaitFor(Function() f.lblPlayerStatus.Text = "PLAY", "resume")
                f.lblNext.PerformClick()
                Assert.Equal(1, f.PlayingTrackno)
                f.lblPre.PerformClick()
                Assert.Equal(0, f.PlayingTrackno)
                f.cmdStop.PerformClick()
                ' Stop clears the playing track to -1 and resets the labels.
                Assert.Equal(-1, f.PlayingTrackno)
                Assert.Equal("STOP", f.lblPlayerStatus.Text)
                Assert.Equal("-", f.lblSongTitle.Text)
                Dim row = f.ListView.Items(2).Bounds
                ' A double-click inside row 2 plays that row.
                CallPrivate(f, "ListView_MouseDoubleClick", f.ListView, New MouseEventArgs(MouseButtons.Left, 2, row.X + 5, row.Y + 3, 0))
                Assert.Equal(2, f.PlayingTrackno)

                ' Repeat one song stays on the track past its end.
                Pump(1500)
                Assert.Equal(2, f.PlayingTrackno)
                Assert.Equal("PLAY", f.lblPlayerStatus.Text)

                ' Repeat all goes on from the last track to the first.
                f.cmdRepeat.PerformClick()
                Assert.Equal("Repeat All", f.lblRepeat.Text)
                ' From the last track, Repeat All goes on to row 0 at the end.
                WaitFor(Function() f.PlayingTrackno = 0 AndAlso f.ListView.Items(0).Font.Bold, "the first track again", 3000)

                ' Without repeat the tracks follow one another without a gap, then playing stops.
                f.cmdRepeat.PerformClick()
                f.cmdRepeat.PerformClick()
                Assert.Equal("No Repeat", f.lblRepeat.Text)
                f.cmdStop.PerformClick()
                ' Deleted after Stop so the capture holds only what the next run plays.
                File.Delete(CaptureFile)
                f.ListView.SelectedItems.Clear()
                f.ListView.Items(0).Selected = True
                f.cmdPlay.PerformClick()
                WaitFor(Function() f.lblPlayerStatus.Text = "PLAY", "PLAY")
                Dim seen As New List(Of Integer)
                WaitFor(Function()
                            ' Records each change of the playing track until the status shows
                            ' STOP.
                            If seen.Count = 0 OrElse seen.Last <> f.PlayingTrackno Then seen.Add(f.PlayingTrackno)
                            Return f.lblPlayerStatus.Text = "STOP"
                        End Function, "the end of the list", 6000)
                Assert.Equal({0, 1, 2, -1}, seen.ToArray())
                Dim all = pcm(0).Concat(pcm(1)).Concat(pcm(2)).ToArray()
                ' The three tracks' PCM is found back to back in the capture, so no silence or
                ' lost bytes came between them.
                Assert.True(IndexOf(Captured(), all) >= 0, "the three tracks were not played back to back")

                ' Shuffle plays every track once.
                f.cmdRepeat.PerformClick()
                f.cmdRepeat.PerformClick()
                f.cmdRepeat.PerformClick()
                Assert.Equal("Shuffle Play", f.lblRepeat.Text)
                ' With no selection, shuffle chooses the order itself.
                f.ListView.SelectedItems.Clear()
                seen.Clear()
                f.cmdPlay.PerformClick()
                WaitFor(Function() f.lblPlayerStatus.Text = "PLAY", "PLAY")
                WaitFor(Function()
                            If seen.Count = 0 OrElse seen.Last <> f.PlayingTrackno Then seen.Add(f.PlayingTrackno)
                            Return f.lblPlayerStatus.Text = "STOP"
                        End Function, "the end of the shuffle", 6000)
                ' Sorted, the changes hold each track once and the final -1, so shuffle played
                ' every track exactly once.
                Assert.Equal({-1, 0, 1, 2}, seen.OrderBy(Function(x) x).ToArray())

                ' The hidden DoP test menu adds a 600 s track of the pattern, played as DoP.
                f.Pattern01010101ToolStripMenuItem.PerformClick()
                Assert.Equal("DoP Test 01010101", f.ListView.Items(3).SubItems(1).Text)
                ' The DoP test track is 600 s long, shown as 10:00.
                Assert.Equal("10:00", f.ListView.Items(3).SubItems(2).Text)
                File.Delete(CaptureFile)
                ' PlayAudio is not public and takes the row index, here the new fourth row.
                CallPrivate(f, "PlayAudio", 3)
                WaitFor(Function() f.lblPlayerStatus.Text = "PLAY", "DoP")
                Assert.Equal("24bit 176.4kHz - DoP", f.lblPCMFormat.Text)
                Pump(300)
                f.cmdStop.PerformClick()
                Dim dop = Captured()
                Dim frames = {&H55, &H55, &H5, &H55, &H55, &H5, &H55, &H55, &HFA, &H55, &H55, &HFA}.Select(Function(b) CByte(b)).ToArray()
                ' The pattern's DoP frames must appear in the capture.
                Assert.True(IndexOf(dop, frames) >= 0, "no DoP frames of the pattern were played")

                ' Reset audio device closes the player; the next play opens a new one.
                f.ButtonResetAudioDevice.PerformClick()
                ' Reset leaves no player until the next Play makes one.
                Assert.Null(f.AudioPlayer)
                Assert.Equal("Sound output: Reset OK", f.LabelNote1.Text)
                f.cmdPlay.PerformClick()
                WaitFor(Function() f.lblPlayerStatus.Text = "PLAY", "PLAY after the reset")
                ' The next Play makes a new player for the configured DirectSound output.
                Assert.IsType(Of AudioPlayerDirectSound_Streamming)(f.AudioPlayer)
            End Sub)
    End Sub

    <Fact>
    Public Sub SetupStartsTheRendererAndServerAndAControlPointPlaysThroughTheLocalPlayer()
        Dim pcm = WriteWav(Path.Combine(Dir, "cp.wav"), 2)
        WithSetup(
            Sub(setup)
                ' Local DirectSound output, with the renderer and the media server both started by
                ' frmMain at start.
                setup.SoundOutput = Config.SoundOutputEnum.DirectSoundLongBuffer
                setup.EnableMediaRenderer = True
                setup.EnableMediaServer = True
            End Sub,
            Sub() RunForm(
                Sub(f)
                    f.NewPlaylistToolStripMenuItem.PerformClick()
                    DropFiles(f, Path.Combine(Dir, "cp.wav"))
                    ' The control point takes the track's URL from the program's own server.
                    Dim server = Field(Of UPnPRootDevice)(f, "MediaServerRootDevice")
                    ' The track's resource URL is taken from the server's content directory entry,
                    ' so the renderer fetches it from the program's own server.
                    Dim url = server.ContentDirectory.Content.Find("0/1/1I").res.Value
                    ' The control URL joins the renderer's location with the AVTransport control
                    ' path of its root device.
                    Dim control As New Uri(f.MediaRendererWebServer.GetLocationURI, f.MediaRendererWebServer.RootDevice.GetServiceURL(UPnPDevice.service.ServiceType_Enum.AVTransport, UPnPDevice.service.URLType_Enum.control))
                    Const AVT = "urn:schemas-upnp-org:service:AVTransport:1"
                    ' The renderer answers Play once the window's timer has started the track, so the
                    ' requests go from another thread while this one keeps the window running.
                    Dim send = Function(action As String, args As String)
                                   ' Run on a pool thread while WaitFor pumps this thread, and
                                   ' Result throws again if the request failed.
                                   Dim request = Task.Run(Function() UPnPServerTests.Soap(control, AVT, action, args))
                                   WaitFor(Function() request.IsCompleted, action, 10000)
                                   Return request.Result
                               End Function
                    File.Delete(CaptureFile)
                    ' The URL is XML-escaped because it sits inside the SOAP body.
                    send("SetAVTransportURI", "<InstanceID>0</InstanceID><CurrentURI>" & Security.SecurityElement.Escape(url) & "</CurrentURI><CurrentURIMetaData></CurrentURIMetaData>")
                    send("Play", "<InstanceID>0</InstanceID><Speed>1</Speed>")
                    WaitFor(Function() f.lblPlayerStatus.Text = "PLAY", "PLAY")
                    ' A track played for a control point is marked with Integer.MaxValue instead
                    ' of a playlist row.
                    Assert.Equal(Integer.MaxValue, f.PlayingTrackno)
                    Assert.Equal(url, f.AudioPlayer.GetCurrentPlayingFilename)
                    ' The first 8000 bytes of the WAV's PCM in the capture show the track really
                    ' played through the local device.
                    WaitFor(Function() IndexOf(Captured(), pcm.Take(8000).ToArray()) >= 0, "the track playing", 10000)

                    ' At the end of the track with no next URI the transport stops, and the subscribers hear it.
                    WaitFor(Function() f.lblPlayerStatus.Text = "STOP", "the end of the track", 5000)
                    Assert.Contains("<CurrentTransportState>STOPPED</CurrentTransportState>", send("GetTransportInfo", "<InstanceID>0</InstanceID>"))
                    ' The renderer's event state records the STOPPED state that its subscribers
                    ' were sent.
                    Assert.Equal(UPnPAVTransportActions.TransportState_Enum.STOPPED, Field(Of UPnPEventNotify)(f, "MediaRendererUPnPEvent").AVTransport.Message.Oldvalues.TransportState)

                    ' With no sound driver yet, the Play creates one and plays.
                    CallPrivate(f, "RemoveSoundDriver")
                    send("Play", "<InstanceID>0</InstanceID><Speed>1</Speed>")
                    WaitFor(Function() f.lblPlayerStatus.Text = "PLAY", "PLAY again")

                    ' A fatal error of the renderer's player closes it and is shown once.
                    Dim errorsShown = 0
                    Dim closer As New Windows.Forms.Timer With {.Interval = 50}
                    AddHandler closer.Tick, Sub()
                                                For Each box In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Text = "Error" AndAlso x.Visible).ToList()
                                                    errorsShown += 1
                                                    box.Close()
                                                Next
                                            End Sub
                    closer.Start()
                    CallPrivate(f, "networkPlayer_FatalError", "device lost")
                    ' The timer closes each error box it finds and counts it.
                    WaitFor(Function() errorsShown > 0, "the error message")
                    ' One more second of handled messages gives a second box time to appear; the
                    ' count must stay 1.
                    Pump(1000)
                    closer.Stop()
                    Assert.Equal(1, errorsShown)
                    send("Stop", "<InstanceID>0</InstanceID>")
                    Assert.True(f.AudioPlayer.Stopped)

                    ' A Play whose URI cannot be opened is answered with its error, not OK.
                    send("SetAVTransportURI", "<InstanceID>0</InstanceID><CurrentURI>http://127.0.0.1:9/none.wav</CurrentURI><CurrentURIMetaData></CurrentURIMetaData>")
                    Dim failedPlay = Task.Run(Function() UPnPServerTests.Soap(control, AVT, "Play", "<InstanceID>0</InstanceID><Speed>1</Speed>"))
                    WaitFor(Function() failedPlay.IsCompleted, "the failed Play", 10000)
                    ' The Play request throws when the renderer answers with an error, which
                    ' faults the task.
                    Assert.True(failedPlay.IsFaulted, "a Play that failed was answered OK")
                    ' Both are stopped here so their sockets are closed before the next test
                    ' starts its own.
                    f.StopMediaRenderer()
                    f.StopMediaServer()
                End Sub))
    End Sub

    <Fact>
    Public Sub NetworkOutputPlaysThePlaylistOnTheRendererPickedInTheSearch()
        Dim pcm = WriteWav(Path.Combine(Dir, "net", "1 net.wav"), 2)
        Dim pcm2 = WriteWav(Path.Combine(Dir, "net", "2 next.wav"), 2)
        ' Declared outside the window so the Finally below can close them even when a step fails.
        Dim r As UPnPRendererPlayerTests.Renderer = Nothing
        Dim ssdp As UPnPSSDP = Nothing
        Try
            WithSetup(
                Sub(setup)
                    setup.SoundOutput = Config.SoundOutputEnum.LocalNetwork
                    setup.EnableMediaServer = True
                End Sub,
                Sub() RunForm(
                Sub(f)
                    ' Unicast SSDP on 127.0.0.1 reaches one listening socket only: the program's own
                    ' media server stops answering searches, so the renderer below is the one found.
                    Dim serverSSDP = GetType(frmMain).GetField("MediaServerSSDP", BindingFlags.Instance Or BindingFlags.NonPublic)
                    ' The socket is closed and the field cleared, so frmMain neither answers nor
                    ' closes it again.
                    CType(serverSSDP.GetValue(f), UPnPSSDP).CloseSocket()
                    serverSSDP.SetValue(f, Nothing)
                    r = New UPnPRendererPlayerTests.Renderer
                    ' The test renderer gets its own SSDP, which answers the search window.
                    ssdp = New UPnPSSDP(r.Network.MyRenderer)
                    f.NewPlaylistToolStripMenuItem.PerformClick()
                    DropFiles(f, Path.Combine(Dir, "net"))

                    ' Play opens the search window; OK picks the one renderer found.
                    Dim tm As New Windows.Forms.Timer With {.Interval = 50}
                    AddHandler tm.Tick, Sub()
                                            For Each search In Application.OpenForms.OfType(Of frmUPnpSearchDevice).ToList()
                                                If search.cmdOK.Enabled Then
                                                    tm.Stop()
                                                    search.cmdOK.PerformClick()
                                                End If
                                            Next
                                        End Sub
                    tm.Start()
                    File.Delete(CaptureFile)
                    f.cmdPlay.PerformClick()
                    ' Network output replaces the local player with the UPnP controller.
                    Assert.IsType(Of AudioPlayerUPnPController)(f.AudioPlayer)
                    Assert.Equal("Sound output: UPnP/DLNA Network", f.LabelNote1.Text)
                    WaitFor(Function() f.lblPlayerStatus.Text = "PLAY", "PLAY", 10000)
                    Assert.True(r.Player.Playing)
                    Assert.Equal("1 net", f.lblSongTitle.Text)

                    ' The window follows the renderer on to the second track and to its end.
                    WaitFor(Function() f.PlayingTrackno = 1 AndAlso f.ListView.Items(1).Font.Bold, "the second track", 10000)
                    Assert.Equal("2 next", f.lblSongTitle.Text)
                    WaitFor(Function() f.lblPlayerStatus.Text = "STOP" AndAlso f.PlayingTrackno = -1, "the end of the playlist", 10000)
                    ' Slices of 8000 bytes taken 100000 bytes in, about 0.57 s into each 2 s
                    ' track, are looked up in the capture.
                    Dim played = Captured(), at1 = IndexOf(played, pcm.Skip(100000).Take(8000).ToArray())
                    ' Track 1's slice must be found before track 2's, so the renderer played both
                    ' and in order.
                    Assert.True(at1 >= 0 AndAlso at1 < IndexOf(played, pcm2.Skip(100000).Take(8000).ToArray()), "the renderer did not play both tracks")

                    f.cmdPlay.PerformClick()
                    ' A second Play on the same list reaches the renderer again.
                    WaitFor(Function() r.Player.Playing, "the renderer playing again", 10000)
                    f.cmdStop.PerformClick()
                    WaitFor(Function() r.Player.Stopped, "the renderer stopping")
                    ' The driver and media server are removed so nothing keeps talking to the
                    ' renderer once it closes.
                    CallPrivate(f, "RemoveSoundDriver")
                    f.StopMediaServer()
                End Sub))
        Finally
            ' Runs even when the window's steps fail, so the renderer's SSDP socket and the
            ' renderer itself are closed.
            ssdp?.CloseSocket()
            r?.Close()
        End Try
    End Sub
End Class
