Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.LabelVersion = New System.Windows.Forms.Label()
        Me.cmdItemDown = New System.Windows.Forms.Button()
        Me.cmdItemUp = New System.Windows.Forms.Button()
        Me.LabelDragDropHelp = New System.Windows.Forms.Label()
        Me.ListView = New System.Windows.Forms.ListView()
        Me.lblPCMFormat = New System.Windows.Forms.Label()
        Me.GroupBoxVolumeControl = New System.Windows.Forms.GroupBox()
        Me.PictureBoxVolume = New System.Windows.Forms.PictureBox()
        Me.ButtonVolumeDown = New System.Windows.Forms.Button()
        Me.ButtonVolumeUp = New System.Windows.Forms.Button()
        Me.lblRepeat = New System.Windows.Forms.Label()
        Me.lblPosition = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.cmdRepeat = New System.Windows.Forms.Button()
        Me.lblNext = New System.Windows.Forms.Button()
        Me.lblPre = New System.Windows.Forms.Button()
        Me.cmdPause = New System.Windows.Forms.Button()
        Me.cmdStop = New System.Windows.Forms.Button()
        Me.cmdPlay = New System.Windows.Forms.Button()
        Me.lblPlayerStatus = New System.Windows.Forms.Label()
        Me.lblSongTitle = New System.Windows.Forms.Label()
        Me.LabelNote1 = New System.Windows.Forms.Label()
        Me.ButtonResetAudioDevice = New System.Windows.Forms.Button()
        Me.ButtonClearPLaylist = New System.Windows.Forms.Button()
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel()
        Me.PlaylistPopUp = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.PlaylistClearAllToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator()
        Me.PlaylistAddToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PlaylistDeleteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem4 = New System.Windows.Forms.ToolStripSeparator()
        Me.PlaylistOpenFolderInWindowsExplorerToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuStripFile = New System.Windows.Forms.MenuStrip()
        Me.PlaylistToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UndoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RedoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem6 = New System.Windows.Forms.ToolStripSeparator()
        Me.NewPlaylistToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripSeparator()
        Me.OpenPlaylistToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SavePlaylistToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem3 = New System.Windows.Forms.ToolStripSeparator()
        Me.AddFilesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.InternetRadioToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SetupToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FirebirdDSDTestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Pattern01010101ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Pattern00110011ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Pattern00001111ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PictureBoxTalvirenLogo = New System.Windows.Forms.PictureBox()
        Me.tmrCheckPosition = New System.Windows.Forms.Timer(Me.components)
        Me.ButtonAddFiles = New System.Windows.Forms.Button()
        Me.picAlbumnImage = New System.Windows.Forms.PictureBox()
        Me.lblArtistAndAlbum = New System.Windows.Forms.Label()
        Me.lblProgressMessage = New System.Windows.Forms.Label()
        Me.ProgressLoading = New System.Windows.Forms.ProgressBar()
        Me.ButtonPanelCancel = New System.Windows.Forms.Button()
        Me.PanelMessage = New System.Windows.Forms.Panel()
        Me.GroupBoxVolumeControl.SuspendLayout()
        CType(Me.PictureBoxVolume, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.PlaylistPopUp.SuspendLayout()
        Me.MenuStripFile.SuspendLayout()
        CType(Me.PictureBoxTalvirenLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picAlbumnImage, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelMessage.SuspendLayout()
        Me.SuspendLayout()
        '
        'LabelVersion
        '
        Me.LabelVersion.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LabelVersion.AutoSize = True
        Me.LabelVersion.Location = New System.Drawing.Point(10, 649)
        Me.LabelVersion.Name = "LabelVersion"
        Me.LabelVersion.Size = New System.Drawing.Size(138, 15)
        Me.LabelVersion.TabIndex = 44
        Me.LabelVersion.Text = "Version 0.10(2014.12.2)"
        '
        'cmdItemDown
        '
        Me.cmdItemDown.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdItemDown.Font = New System.Drawing.Font("Arial", 9.75!)
        Me.cmdItemDown.Image = My.Resources.Resources.control_down
        Me.cmdItemDown.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.cmdItemDown.Location = New System.Drawing.Point(1045, 637)
        Me.cmdItemDown.Margin = New System.Windows.Forms.Padding(3, 5, 3, 5)
        Me.cmdItemDown.Name = "cmdItemDown"
        Me.cmdItemDown.Size = New System.Drawing.Size(50, 36)
        Me.cmdItemDown.TabIndex = 42
        Me.cmdItemDown.UseVisualStyleBackColor = True
        '
        'cmdItemUp
        '
        Me.cmdItemUp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdItemUp.Font = New System.Drawing.Font("Arial", 9.75!)
        Me.cmdItemUp.Image = My.Resources.Resources.control_up
        Me.cmdItemUp.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.cmdItemUp.Location = New System.Drawing.Point(989, 637)
        Me.cmdItemUp.Margin = New System.Windows.Forms.Padding(3, 5, 3, 5)
        Me.cmdItemUp.Name = "cmdItemUp"
        Me.cmdItemUp.Size = New System.Drawing.Size(50, 36)
        Me.cmdItemUp.TabIndex = 41
        Me.cmdItemUp.UseVisualStyleBackColor = True
        '
        'LabelDragDropHelp
        '
        Me.LabelDragDropHelp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LabelDragDropHelp.AutoSize = True
        Me.LabelDragDropHelp.BackColor = System.Drawing.Color.White
        Me.LabelDragDropHelp.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.LabelDragDropHelp.ForeColor = System.Drawing.Color.Blue
        Me.LabelDragDropHelp.Location = New System.Drawing.Point(230, 417)
        Me.LabelDragDropHelp.Name = "LabelDragDropHelp"
        Me.LabelDragDropHelp.Size = New System.Drawing.Size(402, 15)
        Me.LabelDragDropHelp.TabIndex = 43
        Me.LabelDragDropHelp.Text = "참고) 재생하고자 하는 WAV, DSD 오디오 파일을 이곳에 끌어다 놓으십시요"
        Me.LabelDragDropHelp.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ListView
        '
        Me.ListView.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ListView.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.ListView.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ListView.FullRowSelect = True
        Me.ListView.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.ListView.HideSelection = False
        Me.ListView.Location = New System.Drawing.Point(12, 240)
        Me.ListView.Margin = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.ListView.MultiSelect = False
        Me.ListView.Name = "ListView"
        Me.ListView.Size = New System.Drawing.Size(1080, 386)
        Me.ListView.TabIndex = 40
        Me.ListView.UseCompatibleStateImageBehavior = False
        '
        'lblPCMFormat
        '
        Me.lblPCMFormat.ForeColor = System.Drawing.Color.DimGray
        Me.lblPCMFormat.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblPCMFormat.Location = New System.Drawing.Point(450, 49)
        Me.lblPCMFormat.Name = "lblPCMFormat"
        Me.lblPCMFormat.Size = New System.Drawing.Size(210, 15)
        Me.lblPCMFormat.TabIndex = 50
        Me.lblPCMFormat.Text = "24bit 192kHz"
        '
        'GroupBoxVolumeControl
        '
        Me.GroupBoxVolumeControl.Controls.Add(Me.PictureBoxVolume)
        Me.GroupBoxVolumeControl.Controls.Add(Me.ButtonVolumeDown)
        Me.GroupBoxVolumeControl.Controls.Add(Me.ButtonVolumeUp)
        Me.GroupBoxVolumeControl.ForeColor = System.Drawing.Color.DimGray
        Me.GroupBoxVolumeControl.Location = New System.Drawing.Point(662, 176)
        Me.GroupBoxVolumeControl.Name = "GroupBoxVolumeControl"
        Me.GroupBoxVolumeControl.Size = New System.Drawing.Size(437, 55)
        Me.GroupBoxVolumeControl.TabIndex = 49
        Me.GroupBoxVolumeControl.TabStop = False
        Me.GroupBoxVolumeControl.Text = "Volume Control (100%)"
        '
        'PictureBoxVolume
        '
        Me.PictureBoxVolume.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.PictureBoxVolume.Location = New System.Drawing.Point(33, 22)
        Me.PictureBoxVolume.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.PictureBoxVolume.Name = "PictureBoxVolume"
        Me.PictureBoxVolume.Size = New System.Drawing.Size(370, 32)
        Me.PictureBoxVolume.TabIndex = 19
        Me.PictureBoxVolume.TabStop = False
        '
        'ButtonVolumeDown
        '
        Me.ButtonVolumeDown.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Bold)
        Me.ButtonVolumeDown.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.ButtonVolumeDown.Location = New System.Drawing.Point(4, 23)
        Me.ButtonVolumeDown.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.ButtonVolumeDown.Name = "ButtonVolumeDown"
        Me.ButtonVolumeDown.Size = New System.Drawing.Size(30, 30)
        Me.ButtonVolumeDown.TabIndex = 18
        Me.ButtonVolumeDown.TabStop = False
        Me.ButtonVolumeDown.Text = "-"
        Me.ButtonVolumeDown.UseVisualStyleBackColor = True
        '
        'ButtonVolumeUp
        '
        Me.ButtonVolumeUp.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Bold)
        Me.ButtonVolumeUp.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.ButtonVolumeUp.Location = New System.Drawing.Point(402, 23)
        Me.ButtonVolumeUp.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.ButtonVolumeUp.Name = "ButtonVolumeUp"
        Me.ButtonVolumeUp.Size = New System.Drawing.Size(30, 30)
        Me.ButtonVolumeUp.TabIndex = 17
        Me.ButtonVolumeUp.TabStop = False
        Me.ButtonVolumeUp.Text = "+"
        Me.ButtonVolumeUp.UseVisualStyleBackColor = True
        '
        'lblRepeat
        '
        Me.lblRepeat.AutoSize = True
        Me.lblRepeat.Font = New System.Drawing.Font("Arial", 8.25!)
        Me.lblRepeat.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblRepeat.Location = New System.Drawing.Point(232, 102)
        Me.lblRepeat.Name = "lblRepeat"
        Me.lblRepeat.Size = New System.Drawing.Size(57, 14)
        Me.lblRepeat.TabIndex = 48
        Me.lblRepeat.Text = "No Repeat"
        '
        'lblPosition
        '
        Me.lblPosition.AutoSize = True
        Me.lblPosition.Font = New System.Drawing.Font("Arial", 32.0!)
        Me.lblPosition.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.lblPosition.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblPosition.Location = New System.Drawing.Point(225, 122)
        Me.lblPosition.Name = "lblPosition"
        Me.lblPosition.Size = New System.Drawing.Size(168, 49)
        Me.lblPosition.TabIndex = 47
        Me.lblPosition.Text = "0-00:00"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cmdRepeat)
        Me.GroupBox1.Controls.Add(Me.lblNext)
        Me.GroupBox1.Controls.Add(Me.lblPre)
        Me.GroupBox1.Controls.Add(Me.cmdPause)
        Me.GroupBox1.Controls.Add(Me.cmdStop)
        Me.GroupBox1.Controls.Add(Me.cmdPlay)
        Me.GroupBox1.ForeColor = System.Drawing.Color.Gray
        Me.GroupBox1.Location = New System.Drawing.Point(220, 173)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(436, 58)
        Me.GroupBox1.TabIndex = 45
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Play Control"
        '
        'cmdRepeat
        '
        Me.cmdRepeat.Font = New System.Drawing.Font("Arial", 8.0!)
        Me.cmdRepeat.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdRepeat.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.cmdRepeat.Location = New System.Drawing.Point(356, 20)
        Me.cmdRepeat.Name = "cmdRepeat"
        Me.cmdRepeat.Size = New System.Drawing.Size(66, 36)
        Me.cmdRepeat.TabIndex = 25
        Me.cmdRepeat.Text = "Repeat"
        Me.cmdRepeat.UseVisualStyleBackColor = True
        '
        'lblNext
        '
        Me.lblNext.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblNext.Image = CType(resources.GetObject("lblNext.Image"), System.Drawing.Image)
        Me.lblNext.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblNext.Location = New System.Drawing.Point(297, 20)
        Me.lblNext.Name = "lblNext"
        Me.lblNext.Size = New System.Drawing.Size(40, 36)
        Me.lblNext.TabIndex = 24
        Me.lblNext.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.lblNext.UseVisualStyleBackColor = True
        '
        'lblPre
        '
        Me.lblPre.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblPre.Image = CType(resources.GetObject("lblPre.Image"), System.Drawing.Image)
        Me.lblPre.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblPre.Location = New System.Drawing.Point(247, 20)
        Me.lblPre.Name = "lblPre"
        Me.lblPre.Size = New System.Drawing.Size(40, 36)
        Me.lblPre.TabIndex = 23
        Me.lblPre.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.lblPre.UseVisualStyleBackColor = True
        '
        'cmdPause
        '
        Me.cmdPause.Font = New System.Drawing.Font("Arial", 8.0!)
        Me.cmdPause.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdPause.Image = My.Resources.Resources.media_controls_pause_small
        Me.cmdPause.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.cmdPause.Location = New System.Drawing.Point(155, 20)
        Me.cmdPause.Name = "cmdPause"
        Me.cmdPause.Size = New System.Drawing.Size(74, 36)
        Me.cmdPause.TabIndex = 22
        Me.cmdPause.Text = "Pause"
        Me.cmdPause.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdPause.UseVisualStyleBackColor = True
        '
        'cmdStop
        '
        Me.cmdStop.Font = New System.Drawing.Font("Arial", 8.0!)
        Me.cmdStop.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdStop.Image = My.Resources.Resources.media_controls_stop_small
        Me.cmdStop.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.cmdStop.Location = New System.Drawing.Point(84, 20)
        Me.cmdStop.Name = "cmdStop"
        Me.cmdStop.Size = New System.Drawing.Size(63, 36)
        Me.cmdStop.TabIndex = 21
        Me.cmdStop.Text = "&Stop"
        Me.cmdStop.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdStop.UseVisualStyleBackColor = True
        '
        'cmdPlay
        '
        Me.cmdPlay.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold)
        Me.cmdPlay.ForeColor = System.Drawing.Color.Fuchsia
        Me.cmdPlay.Image = My.Resources.Resources.media_controls_play_small
        Me.cmdPlay.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.cmdPlay.Location = New System.Drawing.Point(8, 20)
        Me.cmdPlay.Name = "cmdPlay"
        Me.cmdPlay.Size = New System.Drawing.Size(68, 36)
        Me.cmdPlay.TabIndex = 20
        Me.cmdPlay.Text = "&Play"
        Me.cmdPlay.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdPlay.UseVisualStyleBackColor = True
        '
        'lblPlayerStatus
        '
        Me.lblPlayerStatus.AutoSize = True
        Me.lblPlayerStatus.Font = New System.Drawing.Font("Arial Black", 28.0!)
        Me.lblPlayerStatus.ForeColor = System.Drawing.Color.Black
        Me.lblPlayerStatus.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblPlayerStatus.Location = New System.Drawing.Point(224, 49)
        Me.lblPlayerStatus.Name = "lblPlayerStatus"
        Me.lblPlayerStatus.Size = New System.Drawing.Size(135, 54)
        Me.lblPlayerStatus.TabIndex = 46
        Me.lblPlayerStatus.Text = "STOP"
        Me.lblPlayerStatus.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        '
        'lblSongTitle
        '
        Me.lblSongTitle.AutoEllipsis = True
        Me.lblSongTitle.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold)
        Me.lblSongTitle.ForeColor = System.Drawing.Color.Blue
        Me.lblSongTitle.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblSongTitle.Location = New System.Drawing.Point(449, 93)
        Me.lblSongTitle.Name = "lblSongTitle"
        Me.lblSongTitle.Size = New System.Drawing.Size(650, 19)
        Me.lblSongTitle.TabIndex = 51
        Me.lblSongTitle.Text = "-"
        '
        'LabelNote1
        '
        Me.LabelNote1.AutoSize = True
        Me.LabelNote1.Location = New System.Drawing.Point(447, 142)
        Me.LabelNote1.Name = "LabelNote1"
        Me.LabelNote1.Size = New System.Drawing.Size(278, 15)
        Me.LabelNote1.TabIndex = 52
        Me.LabelNote1.Text = "Note) WASAPI Exclusive(bit perfect) Playback only."
        '
        'ButtonResetAudioDevice
        '
        Me.ButtonResetAudioDevice.Location = New System.Drawing.Point(763, 135)
        Me.ButtonResetAudioDevice.Name = "ButtonResetAudioDevice"
        Me.ButtonResetAudioDevice.Size = New System.Drawing.Size(140, 29)
        Me.ButtonResetAudioDevice.TabIndex = 53
        Me.ButtonResetAudioDevice.Text = "Reset Audio Device"
        Me.ButtonResetAudioDevice.UseVisualStyleBackColor = True
        '
        'ButtonClearPLaylist
        '
        Me.ButtonClearPLaylist.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonClearPLaylist.Location = New System.Drawing.Point(730, 640)
        Me.ButtonClearPLaylist.Name = "ButtonClearPLaylist"
        Me.ButtonClearPLaylist.Size = New System.Drawing.Size(112, 31)
        Me.ButtonClearPLaylist.TabIndex = 54
        Me.ButtonClearPLaylist.Text = "Clear Playlist"
        Me.ButtonClearPLaylist.UseVisualStyleBackColor = True
        '
        'LinkLabel1
        '
        Me.LinkLabel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LinkLabel1.AutoSize = True
        Me.LinkLabel1.Location = New System.Drawing.Point(974, 145)
        Me.LinkLabel1.Name = "LinkLabel1"
        Me.LinkLabel1.Size = New System.Drawing.Size(123, 15)
        Me.LinkLabel1.TabIndex = 56
        Me.LinkLabel1.TabStop = True
        Me.LinkLabel1.Text = "www.musicstore.example"
        Me.LinkLabel1.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'PlaylistPopUp
        '
        Me.PlaylistPopUp.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.PlaylistClearAllToolStripMenuItem, Me.ToolStripMenuItem1, Me.PlaylistAddToolStripMenuItem, Me.PlaylistDeleteToolStripMenuItem, Me.ToolStripMenuItem4, Me.PlaylistOpenFolderInWindowsExplorerToolStripMenuItem})
        Me.PlaylistPopUp.Name = "PlaylistPopUp"
        Me.PlaylistPopUp.Size = New System.Drawing.Size(255, 104)
        '
        'PlaylistClearAllToolStripMenuItem
        '
        Me.PlaylistClearAllToolStripMenuItem.Name = "PlaylistClearAllToolStripMenuItem"
        Me.PlaylistClearAllToolStripMenuItem.Size = New System.Drawing.Size(254, 22)
        Me.PlaylistClearAllToolStripMenuItem.Text = "Clear All"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(251, 6)
        '
        'PlaylistAddToolStripMenuItem
        '
        Me.PlaylistAddToolStripMenuItem.Name = "PlaylistAddToolStripMenuItem"
        Me.PlaylistAddToolStripMenuItem.Size = New System.Drawing.Size(254, 22)
        Me.PlaylistAddToolStripMenuItem.Text = "Add"
        '
        'PlaylistDeleteToolStripMenuItem
        '
        Me.PlaylistDeleteToolStripMenuItem.Name = "PlaylistDeleteToolStripMenuItem"
        Me.PlaylistDeleteToolStripMenuItem.Size = New System.Drawing.Size(254, 22)
        Me.PlaylistDeleteToolStripMenuItem.Text = "Delete"
        '
        'ToolStripMenuItem4
        '
        Me.ToolStripMenuItem4.Name = "ToolStripMenuItem4"
        Me.ToolStripMenuItem4.Size = New System.Drawing.Size(251, 6)
        '
        'PlaylistOpenFolderInWindowsExplorerToolStripMenuItem
        '
        Me.PlaylistOpenFolderInWindowsExplorerToolStripMenuItem.Name = "PlaylistOpenFolderInWindowsExplorerToolStripMenuItem"
        Me.PlaylistOpenFolderInWindowsExplorerToolStripMenuItem.Size = New System.Drawing.Size(254, 22)
        Me.PlaylistOpenFolderInWindowsExplorerToolStripMenuItem.Text = "Open Folder in Windows Explorer"
        '
        'MenuStripFile
        '
        Me.MenuStripFile.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.MenuStripFile.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.PlaylistToolStripMenuItem, Me.InternetRadioToolStripMenuItem, Me.SetupToolStripMenuItem, Me.FirebirdDSDTestToolStripMenuItem})
        Me.MenuStripFile.Location = New System.Drawing.Point(0, 0)
        Me.MenuStripFile.Name = "MenuStripFile"
        Me.MenuStripFile.Size = New System.Drawing.Size(1104, 24)
        Me.MenuStripFile.TabIndex = 58
        Me.MenuStripFile.Text = "MenuStrip1"
        '
        'PlaylistToolStripMenuItem
        '
        Me.PlaylistToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.UndoToolStripMenuItem, Me.RedoToolStripMenuItem, Me.ToolStripMenuItem6, Me.NewPlaylistToolStripMenuItem, Me.ToolStripMenuItem2, Me.OpenPlaylistToolStripMenuItem, Me.SavePlaylistToolStripMenuItem, Me.ToolStripMenuItem3, Me.AddFilesToolStripMenuItem})
        Me.PlaylistToolStripMenuItem.Name = "PlaylistToolStripMenuItem"
        Me.PlaylistToolStripMenuItem.Size = New System.Drawing.Size(58, 20)
        Me.PlaylistToolStripMenuItem.Text = "&Playlist"
        '
        'UndoToolStripMenuItem
        '
        Me.UndoToolStripMenuItem.Name = "UndoToolStripMenuItem"
        Me.UndoToolStripMenuItem.Size = New System.Drawing.Size(146, 22)
        Me.UndoToolStripMenuItem.Text = "Undo"
        '
        'RedoToolStripMenuItem
        '
        Me.RedoToolStripMenuItem.Name = "RedoToolStripMenuItem"
        Me.RedoToolStripMenuItem.Size = New System.Drawing.Size(146, 22)
        Me.RedoToolStripMenuItem.Text = "Redo"
        '
        'ToolStripMenuItem6
        '
        Me.ToolStripMenuItem6.Name = "ToolStripMenuItem6"
        Me.ToolStripMenuItem6.Size = New System.Drawing.Size(143, 6)
        '
        'NewPlaylistToolStripMenuItem
        '
        Me.NewPlaylistToolStripMenuItem.Name = "NewPlaylistToolStripMenuItem"
        Me.NewPlaylistToolStripMenuItem.Size = New System.Drawing.Size(146, 22)
        Me.NewPlaylistToolStripMenuItem.Text = "New"
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(143, 6)
        '
        'OpenPlaylistToolStripMenuItem
        '
        Me.OpenPlaylistToolStripMenuItem.Name = "OpenPlaylistToolStripMenuItem"
        Me.OpenPlaylistToolStripMenuItem.Size = New System.Drawing.Size(146, 22)
        Me.OpenPlaylistToolStripMenuItem.Text = "Open Playlist"
        '
        'SavePlaylistToolStripMenuItem
        '
        Me.SavePlaylistToolStripMenuItem.Name = "SavePlaylistToolStripMenuItem"
        Me.SavePlaylistToolStripMenuItem.Size = New System.Drawing.Size(146, 22)
        Me.SavePlaylistToolStripMenuItem.Text = "Save Playlist"
        '
        'ToolStripMenuItem3
        '
        Me.ToolStripMenuItem3.Name = "ToolStripMenuItem3"
        Me.ToolStripMenuItem3.Size = New System.Drawing.Size(143, 6)
        '
        'AddFilesToolStripMenuItem
        '
        Me.AddFilesToolStripMenuItem.Name = "AddFilesToolStripMenuItem"
        Me.AddFilesToolStripMenuItem.Size = New System.Drawing.Size(146, 22)
        Me.AddFilesToolStripMenuItem.Text = "Add Files ..."
        '
        'InternetRadioToolStripMenuItem
        '
        Me.InternetRadioToolStripMenuItem.Name = "InternetRadioToolStripMenuItem"
        Me.InternetRadioToolStripMenuItem.Size = New System.Drawing.Size(96, 20)
        Me.InternetRadioToolStripMenuItem.Text = "Internet Radio"
        '
        'SetupToolStripMenuItem
        '
        Me.SetupToolStripMenuItem.Name = "SetupToolStripMenuItem"
        Me.SetupToolStripMenuItem.Size = New System.Drawing.Size(51, 20)
        Me.SetupToolStripMenuItem.Text = "Setup"
        '
        'FirebirdDSDTestToolStripMenuItem
        '
        Me.FirebirdDSDTestToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Pattern01010101ToolStripMenuItem, Me.Pattern00110011ToolStripMenuItem, Me.Pattern00001111ToolStripMenuItem})
        Me.FirebirdDSDTestToolStripMenuItem.Name = "FirebirdDSDTestToolStripMenuItem"
        Me.FirebirdDSDTestToolStripMenuItem.Size = New System.Drawing.Size(181, 20)
        Me.FirebirdDSDTestToolStripMenuItem.Text = "Firebird DoP 테스트 파일 추가"
        Me.FirebirdDSDTestToolStripMenuItem.Visible = False
        '
        'Pattern01010101ToolStripMenuItem
        '
        Me.Pattern01010101ToolStripMenuItem.Name = "Pattern01010101ToolStripMenuItem"
        Me.Pattern01010101ToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.Pattern01010101ToolStripMenuItem.Text = "Pattern 0101/0101"
        '
        'Pattern00110011ToolStripMenuItem
        '
        Me.Pattern00110011ToolStripMenuItem.Name = "Pattern00110011ToolStripMenuItem"
        Me.Pattern00110011ToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.Pattern00110011ToolStripMenuItem.Text = "Pattern 0011/0011"
        '
        'Pattern00001111ToolStripMenuItem
        '
        Me.Pattern00001111ToolStripMenuItem.Name = "Pattern00001111ToolStripMenuItem"
        Me.Pattern00001111ToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.Pattern00001111ToolStripMenuItem.Text = "Pattern 0000/1111"
        '
        'PictureBoxTalvirenLogo
        '
        Me.PictureBoxTalvirenLogo.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PictureBoxTalvirenLogo.BackColor = System.Drawing.Color.Transparent
        Me.PictureBoxTalvirenLogo.Image = My.Resources.Resources.talviren_logo
        Me.PictureBoxTalvirenLogo.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.PictureBoxTalvirenLogo.Location = New System.Drawing.Point(1010, 122)
        Me.PictureBoxTalvirenLogo.Name = "PictureBoxTalvirenLogo"
        Me.PictureBoxTalvirenLogo.Size = New System.Drawing.Size(90, 20)
        Me.PictureBoxTalvirenLogo.TabIndex = 60
        Me.PictureBoxTalvirenLogo.TabStop = False
        '
        'tmrCheckPosition
        '
        Me.tmrCheckPosition.Interval = 10
        '
        'ButtonAddFiles
        '
        Me.ButtonAddFiles.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonAddFiles.Location = New System.Drawing.Point(848, 640)
        Me.ButtonAddFiles.Name = "ButtonAddFiles"
        Me.ButtonAddFiles.Size = New System.Drawing.Size(135, 31)
        Me.ButtonAddFiles.TabIndex = 61
        Me.ButtonAddFiles.Text = "Add Files"
        Me.ButtonAddFiles.UseVisualStyleBackColor = True
        '
        'picAlbumnImage
        '
        Me.picAlbumnImage.BackColor = System.Drawing.Color.White
        Me.picAlbumnImage.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.picAlbumnImage.Location = New System.Drawing.Point(12, 31)
        Me.picAlbumnImage.Name = "picAlbumnImage"
        Me.picAlbumnImage.Size = New System.Drawing.Size(200, 200)
        Me.picAlbumnImage.TabIndex = 63
        Me.picAlbumnImage.TabStop = False
        '
        'lblArtistAndAlbum
        '
        Me.lblArtistAndAlbum.AutoEllipsis = True
        Me.lblArtistAndAlbum.Font = New System.Drawing.Font("Arial", 9.75!)
        Me.lblArtistAndAlbum.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblArtistAndAlbum.Location = New System.Drawing.Point(450, 72)
        Me.lblArtistAndAlbum.Name = "lblArtistAndAlbum"
        Me.lblArtistAndAlbum.Size = New System.Drawing.Size(650, 21)
        Me.lblArtistAndAlbum.TabIndex = 64
        Me.lblArtistAndAlbum.Text = "-"
        '
        'lblProgressMessage
        '
        Me.lblProgressMessage.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblProgressMessage.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblProgressMessage.Location = New System.Drawing.Point(0, 4)
        Me.lblProgressMessage.Name = "lblProgressMessage"
        Me.lblProgressMessage.Size = New System.Drawing.Size(428, 19)
        Me.lblProgressMessage.TabIndex = 0
        Me.lblProgressMessage.Text = "Scan Disk..."
        Me.lblProgressMessage.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'ProgressLoading
        '
        Me.ProgressLoading.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.ProgressLoading.Location = New System.Drawing.Point(18, 25)
        Me.ProgressLoading.Name = "ProgressLoading"
        Me.ProgressLoading.Size = New System.Drawing.Size(394, 18)
        Me.ProgressLoading.Step = 1
        Me.ProgressLoading.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.ProgressLoading.TabIndex = 1
        '
        'ButtonPanelCancel
        '
        Me.ButtonPanelCancel.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.ButtonPanelCancel.Location = New System.Drawing.Point(162, 49)
        Me.ButtonPanelCancel.Name = "ButtonPanelCancel"
        Me.ButtonPanelCancel.Size = New System.Drawing.Size(102, 25)
        Me.ButtonPanelCancel.TabIndex = 2
        Me.ButtonPanelCancel.Text = "Cancel"
        Me.ButtonPanelCancel.UseVisualStyleBackColor = True
        '
        'PanelMessage
        '
        Me.PanelMessage.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.PanelMessage.BackColor = System.Drawing.Color.Wheat
        Me.PanelMessage.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.PanelMessage.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PanelMessage.Controls.Add(Me.ButtonPanelCancel)
        Me.PanelMessage.Controls.Add(Me.ProgressLoading)
        Me.PanelMessage.Controls.Add(Me.lblProgressMessage)
        Me.PanelMessage.Location = New System.Drawing.Point(337, 297)
        Me.PanelMessage.Name = "PanelMessage"
        Me.PanelMessage.Size = New System.Drawing.Size(430, 79)
        Me.PanelMessage.TabIndex = 65
        Me.PanelMessage.Visible = False
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1104, 673)
        Me.Controls.Add(Me.PanelMessage)
        Me.Controls.Add(Me.lblArtistAndAlbum)
        Me.Controls.Add(Me.picAlbumnImage)
        Me.Controls.Add(Me.ButtonAddFiles)
        Me.Controls.Add(Me.PictureBoxTalvirenLogo)
        Me.Controls.Add(Me.LinkLabel1)
        Me.Controls.Add(Me.ButtonClearPLaylist)
        Me.Controls.Add(Me.ButtonResetAudioDevice)
        Me.Controls.Add(Me.LabelNote1)
        Me.Controls.Add(Me.lblSongTitle)
        Me.Controls.Add(Me.lblPCMFormat)
        Me.Controls.Add(Me.GroupBoxVolumeControl)
        Me.Controls.Add(Me.lblRepeat)
        Me.Controls.Add(Me.lblPosition)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.lblPlayerStatus)
        Me.Controls.Add(Me.LabelVersion)
        Me.Controls.Add(Me.cmdItemDown)
        Me.Controls.Add(Me.cmdItemUp)
        Me.Controls.Add(Me.LabelDragDropHelp)
        Me.Controls.Add(Me.ListView)
        Me.Controls.Add(Me.MenuStripFile)
        Me.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStripFile
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.MinimumSize = New System.Drawing.Size(1120, 711)
        Me.Name = "frmMain"
        Me.Text = "Talviren Audio Simple Player"
        Me.GroupBoxVolumeControl.ResumeLayout(False)
        CType(Me.PictureBoxVolume, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.PlaylistPopUp.ResumeLayout(False)
        Me.MenuStripFile.ResumeLayout(False)
        Me.MenuStripFile.PerformLayout()
        CType(Me.PictureBoxTalvirenLogo, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picAlbumnImage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelMessage.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
