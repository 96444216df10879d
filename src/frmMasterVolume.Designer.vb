<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMasterVolume
    Inherits System.Windows.Forms.Form

    'Form은(는) Dispose를 재정의하여 구성 요소 목록을 정리합니다.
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
    '코드 편집기를 사용하여 수정하지 마십시오.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ButtonVolumeDown_Large = New System.Windows.Forms.Button()
        Me.ButtonVolumeUp_Large = New System.Windows.Forms.Button()
        Me.LabelVolume = New System.Windows.Forms.Label()
        Me.PictureBoxVolume = New System.Windows.Forms.PictureBox()
        Me.ButtonVolumeDown = New System.Windows.Forms.Button()
        Me.ButtonVolumeUp = New System.Windows.Forms.Button()
        Me.CheckBoxMute = New System.Windows.Forms.CheckBox()
        CType(Me.PictureBoxVolume, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ButtonVolumeDown_Large
        '
        Me.ButtonVolumeDown_Large.Location = New System.Drawing.Point(9, 60)
        Me.ButtonVolumeDown_Large.Name = "ButtonVolumeDown_Large"
        Me.ButtonVolumeDown_Large.Size = New System.Drawing.Size(43, 44)
        Me.ButtonVolumeDown_Large.TabIndex = 15
        Me.ButtonVolumeDown_Large.TabStop = False
        Me.ButtonVolumeDown_Large.Text = "<<"
        Me.ButtonVolumeDown_Large.UseVisualStyleBackColor = True
        '
        'ButtonVolumeUp_Large
        '
        Me.ButtonVolumeUp_Large.Location = New System.Drawing.Point(221, 60)
        Me.ButtonVolumeUp_Large.Name = "ButtonVolumeUp_Large"
        Me.ButtonVolumeUp_Large.Size = New System.Drawing.Size(43, 45)
        Me.ButtonVolumeUp_Large.TabIndex = 14
        Me.ButtonVolumeUp_Large.TabStop = False
        Me.ButtonVolumeUp_Large.Text = ">>"
        Me.ButtonVolumeUp_Large.UseVisualStyleBackColor = True
        '
        'LabelVolume
        '
        Me.LabelVolume.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelVolume.Location = New System.Drawing.Point(113, 73)
        Me.LabelVolume.Name = "LabelVolume"
        Me.LabelVolume.Size = New System.Drawing.Size(47, 30)
        Me.LabelVolume.TabIndex = 13
        Me.LabelVolume.Text = "0%"
        Me.LabelVolume.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'PictureBoxVolume
        '
        Me.PictureBoxVolume.Location = New System.Drawing.Point(0, 9)
        Me.PictureBoxVolume.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.PictureBoxVolume.Name = "PictureBoxVolume"
        Me.PictureBoxVolume.Size = New System.Drawing.Size(375, 43)
        Me.PictureBoxVolume.TabIndex = 12
        Me.PictureBoxVolume.TabStop = False
        '
        'ButtonVolumeDown
        '
        Me.ButtonVolumeDown.Location = New System.Drawing.Point(68, 60)
        Me.ButtonVolumeDown.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.ButtonVolumeDown.Name = "ButtonVolumeDown"
        Me.ButtonVolumeDown.Size = New System.Drawing.Size(41, 45)
        Me.ButtonVolumeDown.TabIndex = 11
        Me.ButtonVolumeDown.TabStop = False
        Me.ButtonVolumeDown.Text = "<"
        Me.ButtonVolumeDown.UseVisualStyleBackColor = True
        '
        'ButtonVolumeUp
        '
        Me.ButtonVolumeUp.Location = New System.Drawing.Point(165, 60)
        Me.ButtonVolumeUp.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.ButtonVolumeUp.Name = "ButtonVolumeUp"
        Me.ButtonVolumeUp.Size = New System.Drawing.Size(41, 45)
        Me.ButtonVolumeUp.TabIndex = 10
        Me.ButtonVolumeUp.TabStop = False
        Me.ButtonVolumeUp.Text = ">"
        Me.ButtonVolumeUp.UseVisualStyleBackColor = True
        '
        'CheckBoxMute
        '
        Me.CheckBoxMute.AutoSize = True
        Me.CheckBoxMute.Font = New System.Drawing.Font("Calibri", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CheckBoxMute.ForeColor = System.Drawing.Color.CornflowerBlue
        Me.CheckBoxMute.Location = New System.Drawing.Point(293, 70)
        Me.CheckBoxMute.Name = "CheckBoxMute"
        Me.CheckBoxMute.Size = New System.Drawing.Size(70, 27)
        Me.CheckBoxMute.TabIndex = 16
        Me.CheckBoxMute.Text = "Mute"
        Me.CheckBoxMute.UseVisualStyleBackColor = True
        '
        'frmMasterVolume
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(375, 114)
        Me.Controls.Add(Me.CheckBoxMute)
        Me.Controls.Add(Me.ButtonVolumeDown_Large)
        Me.Controls.Add(Me.ButtonVolumeUp_Large)
        Me.Controls.Add(Me.LabelVolume)
        Me.Controls.Add(Me.PictureBoxVolume)
        Me.Controls.Add(Me.ButtonVolumeDown)
        Me.Controls.Add(Me.ButtonVolumeUp)
        Me.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMasterVolume"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.Text = "Master Volume"
        Me.TopMost = True
        CType(Me.PictureBoxVolume, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ButtonVolumeDown_Large As Button
    Friend WithEvents ButtonVolumeUp_Large As Button
    Friend WithEvents LabelVolume As Label
    Friend WithEvents PictureBoxVolume As PictureBox
    Friend WithEvents ButtonVolumeDown As Button
    Friend WithEvents ButtonVolumeUp As Button
    Friend WithEvents CheckBoxMute As CheckBox
End Class
