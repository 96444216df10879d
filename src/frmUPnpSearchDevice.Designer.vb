<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUPnpSearchDevice
    Inherits System.Windows.Forms.Form

    'Form은 Dispose를 재정의하여 구성 요소 목록을 정리합니다.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows Form 디자이너에 필요합니다.
    Private components As System.ComponentModel.IContainer

    '참고: 다음 프로시저는 Windows Form 디자이너에 필요합니다.
    '수정하려면 Windows Form 디자이너를 사용하십시오.  
    '코드 편집기를 비롯하여 코드를 사용하여 수정하지 마십시오.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.LabelTitle = New System.Windows.Forms.Label()
        Me.PlayerList = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ImageListICON = New System.Windows.Forms.ImageList(Me.components)
        Me.PanelMessage = New System.Windows.Forms.Panel()
        Me.LabelPanelMessage = New System.Windows.Forms.Label()
        Me.TimerDelayRun = New System.Windows.Forms.Timer(Me.components)
        Me.cmdRescan = New System.Windows.Forms.Button()
        Me.PanelMessage.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdOK
        '
        Me.cmdOK.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdOK.Location = New System.Drawing.Point(374, 407)
        Me.cmdOK.Margin = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(99, 38)
        Me.cmdOK.TabIndex = 9
        Me.cmdOK.Text = "&OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'LabelTitle
        '
        Me.LabelTitle.AutoSize = True
        Me.LabelTitle.Font = New System.Drawing.Font("Arial", 11.0!)
        Me.LabelTitle.Location = New System.Drawing.Point(18, 11)
        Me.LabelTitle.Name = "LabelTitle"
        Me.LabelTitle.Size = New System.Drawing.Size(328, 17)
        Me.LabelTitle.TabIndex = 8
        Me.LabelTitle.Text = "Network Search Result. Select server to connect."
        '
        'PlayerList
        '
        Me.PlayerList.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2})
        Me.PlayerList.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PlayerList.FullRowSelect = True
        Me.PlayerList.HideSelection = False
        Me.PlayerList.Location = New System.Drawing.Point(12, 40)
        Me.PlayerList.Margin = New System.Windows.Forms.Padding(3, 5, 3, 5)
        Me.PlayerList.Name = "PlayerList"
        Me.PlayerList.Size = New System.Drawing.Size(689, 356)
        Me.PlayerList.TabIndex = 7
        Me.PlayerList.UseCompatibleStateImageBehavior = False
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Player Name"
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "IP address"
        '
        'ImageListICON
        '
        Me.ImageListICON.ColorDepth = System.Windows.Forms.ColorDepth.Depth24Bit
        Me.ImageListICON.ImageSize = New System.Drawing.Size(32, 32)
        Me.ImageListICON.TransparentColor = System.Drawing.Color.Transparent
        '
        'PanelMessage
        '
        Me.PanelMessage.BackColor = System.Drawing.Color.PeachPuff
        Me.PanelMessage.Controls.Add(Me.LabelPanelMessage)
        Me.PanelMessage.ForeColor = System.Drawing.Color.Black
        Me.PanelMessage.Location = New System.Drawing.Point(192, 177)
        Me.PanelMessage.Name = "PanelMessage"
        Me.PanelMessage.Size = New System.Drawing.Size(342, 53)
        Me.PanelMessage.TabIndex = 10
        '
        'LabelPanelMessage
        '
        Me.LabelPanelMessage.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelPanelMessage.Location = New System.Drawing.Point(12, 16)
        Me.LabelPanelMessage.Name = "LabelPanelMessage"
        Me.LabelPanelMessage.Size = New System.Drawing.Size(314, 24)
        Me.LabelPanelMessage.TabIndex = 0
        Me.LabelPanelMessage.Text = "Now Searching..."
        Me.LabelPanelMessage.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'TimerDelayRun
        '
        '
        'cmdRescan
        '
        Me.cmdRescan.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdRescan.Location = New System.Drawing.Point(247, 407)
        Me.cmdRescan.Margin = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.cmdRescan.Name = "cmdRescan"
        Me.cmdRescan.Size = New System.Drawing.Size(99, 38)
        Me.cmdRescan.TabIndex = 11
        Me.cmdRescan.Text = "&Rescan"
        Me.cmdRescan.UseVisualStyleBackColor = True
        '
        'frmUPnpSearchDevice
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(714, 448)
        Me.ControlBox = False
        Me.Controls.Add(Me.cmdRescan)
        Me.Controls.Add(Me.PanelMessage)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.LabelTitle)
        Me.Controls.Add(Me.PlayerList)
        Me.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.Name = "frmUPnpSearchDevice"
        Me.Text = "Search Network Player"
        Me.PanelMessage.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents LabelTitle As System.Windows.Forms.Label
    Friend WithEvents PlayerList As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ImageListICON As System.Windows.Forms.ImageList
    Friend WithEvents PanelMessage As System.Windows.Forms.Panel
    Friend WithEvents LabelPanelMessage As System.Windows.Forms.Label
    Friend WithEvents TimerDelayRun As System.Windows.Forms.Timer
    Friend WithEvents cmdRescan As System.Windows.Forms.Button
End Class
