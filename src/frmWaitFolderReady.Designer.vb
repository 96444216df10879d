<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmWaitFolderReady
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

    'Windows Form 디자이너를 사용하여 수정할 수 있습니다.  
    '코드 편집기를 사용하여 수정하지 마십시오.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.LabelMessage = New System.Windows.Forms.Label()
        Me.LabelErrMessage = New System.Windows.Forms.Label()
        Me.tmrTimer = New System.Windows.Forms.Timer(Me.components)
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.LabelFolderName = New System.Windows.Forms.Label()
        Me.PictureBoxSystemIcon = New System.Windows.Forms.PictureBox()
        Me.Panel1.SuspendLayout()
        CType(Me.PictureBoxSystemIcon, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.Cancel_Button.Location = New System.Drawing.Point(398, 142)
        Me.Cancel_Button.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(89, 31)
        Me.Cancel_Button.TabIndex = 1
        Me.Cancel_Button.Text = "대기 취소"
        '
        'LabelMessage
        '
        Me.LabelMessage.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LabelMessage.BackColor = System.Drawing.Color.White
        Me.LabelMessage.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.LabelMessage.Location = New System.Drawing.Point(90, 79)
        Me.LabelMessage.Name = "LabelMessage"
        Me.LabelMessage.Size = New System.Drawing.Size(397, 33)
        Me.LabelMessage.TabIndex = 1
        Me.LabelMessage.Text = "{0}초 동안 접속을 시도합니다."
        '
        'LabelErrMessage
        '
        Me.LabelErrMessage.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LabelErrMessage.AutoSize = True
        Me.LabelErrMessage.BackColor = System.Drawing.Color.White
        Me.LabelErrMessage.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.LabelErrMessage.Location = New System.Drawing.Point(90, 55)
        Me.LabelErrMessage.Name = "LabelErrMessage"
        Me.LabelErrMessage.Size = New System.Drawing.Size(151, 15)
        Me.LabelErrMessage.TabIndex = 2
        Me.LabelErrMessage.Text = "폴더에 접근할 수 없습니다."
        '
        'tmrTimer
        '
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.Controls.Add(Me.LabelFolderName)
        Me.Panel1.Controls.Add(Me.LabelMessage)
        Me.Panel1.Controls.Add(Me.LabelErrMessage)
        Me.Panel1.Controls.Add(Me.PictureBoxSystemIcon)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(499, 129)
        Me.Panel1.TabIndex = 7
        '
        'LabelFolderName
        '
        Me.LabelFolderName.AutoSize = True
        Me.LabelFolderName.Location = New System.Drawing.Point(90, 30)
        Me.LabelFolderName.Name = "LabelFolderName"
        Me.LabelFolderName.Size = New System.Drawing.Size(54, 15)
        Me.LabelFolderName.TabIndex = 3
        Me.LabelFolderName.Text = "C:\Music"
        '
        'PictureBoxSystemIcon
        '
        Me.PictureBoxSystemIcon.BackColor = System.Drawing.Color.White
        Me.PictureBoxSystemIcon.Image = My.Resources.Resources.Error_128
        Me.PictureBoxSystemIcon.Location = New System.Drawing.Point(14, 30)
        Me.PictureBoxSystemIcon.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.PictureBoxSystemIcon.Name = "PictureBoxSystemIcon"
        Me.PictureBoxSystemIcon.Size = New System.Drawing.Size(70, 70)
        Me.PictureBoxSystemIcon.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBoxSystemIcon.TabIndex = 2
        Me.PictureBoxSystemIcon.TabStop = False
        '
        'frmWaitFolderReady
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(499, 184)
        Me.Controls.Add(Me.Cancel_Button)
        Me.Controls.Add(Me.Panel1)
        Me.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmWaitFolderReady"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "폴더 접속 대기"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.PictureBoxSystemIcon, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents LabelMessage As System.Windows.Forms.Label
    Friend WithEvents LabelErrMessage As System.Windows.Forms.Label
    Friend WithEvents tmrTimer As System.Windows.Forms.Timer
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents PictureBoxSystemIcon As System.Windows.Forms.PictureBox
    Friend WithEvents LabelFolderName As System.Windows.Forms.Label
End Class
