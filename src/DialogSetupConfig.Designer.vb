<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogSetupConfig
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
        Me.GroupBoxSoundOutput = New System.Windows.Forms.GroupBox()
        Me.RadioButtonDirectSound = New System.Windows.Forms.RadioButton()
        Me.RadioButtonWasapi = New System.Windows.Forms.RadioButton()
        Me.RadioButtonNetwork = New System.Windows.Forms.RadioButton()
        Me.GroupBoxDSDPlaybackMethod = New System.Windows.Forms.GroupBox()
        Me.RadioButtonDoP = New System.Windows.Forms.RadioButton()
        Me.RadioButtonDSDtoPCM = New System.Windows.Forms.RadioButton()
        Me.CheckBoxMediaRenderer = New System.Windows.Forms.CheckBox()
        Me.CheckBoxMediaServer = New System.Windows.Forms.CheckBox()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.GroupBoxSoundOutput.SuspendLayout()
        Me.GroupBoxDSDPlaybackMethod.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBoxSoundOutput
        '
        Me.GroupBoxSoundOutput.Controls.Add(Me.RadioButtonDirectSound)
        Me.GroupBoxSoundOutput.Controls.Add(Me.RadioButtonWasapi)
        Me.GroupBoxSoundOutput.Controls.Add(Me.RadioButtonNetwork)
        Me.GroupBoxSoundOutput.Location = New System.Drawing.Point(12, 12)
        Me.GroupBoxSoundOutput.Name = "GroupBoxSoundOutput"
        Me.GroupBoxSoundOutput.Size = New System.Drawing.Size(300, 110)
        Me.GroupBoxSoundOutput.TabIndex = 0
        Me.GroupBoxSoundOutput.TabStop = False
        Me.GroupBoxSoundOutput.Text = "Sound output"
        '
        'RadioButtonDirectSound
        '
        Me.RadioButtonDirectSound.AutoSize = True
        Me.RadioButtonDirectSound.Location = New System.Drawing.Point(15, 24)
        Me.RadioButtonDirectSound.Name = "RadioButtonDirectSound"
        Me.RadioButtonDirectSound.TabIndex = 0
        Me.RadioButtonDirectSound.Text = "Direct Sound"
        Me.RadioButtonDirectSound.UseVisualStyleBackColor = True
        '
        'RadioButtonWasapi
        '
        Me.RadioButtonWasapi.AutoSize = True
        Me.RadioButtonWasapi.Location = New System.Drawing.Point(15, 52)
        Me.RadioButtonWasapi.Name = "RadioButtonWasapi"
        Me.RadioButtonWasapi.TabIndex = 1
        Me.RadioButtonWasapi.Text = "WASAPI Exclusive"
        Me.RadioButtonWasapi.UseVisualStyleBackColor = True
        '
        'RadioButtonNetwork
        '
        Me.RadioButtonNetwork.AutoSize = True
        Me.RadioButtonNetwork.Location = New System.Drawing.Point(15, 80)
        Me.RadioButtonNetwork.Name = "RadioButtonNetwork"
        Me.RadioButtonNetwork.TabIndex = 2
        Me.RadioButtonNetwork.Text = "UPnP/DLNA Network"
        Me.RadioButtonNetwork.UseVisualStyleBackColor = True
        '
        'GroupBoxDSDPlaybackMethod
        '
        Me.GroupBoxDSDPlaybackMethod.Controls.Add(Me.RadioButtonDoP)
        Me.GroupBoxDSDPlaybackMethod.Controls.Add(Me.RadioButtonDSDtoPCM)
        Me.GroupBoxDSDPlaybackMethod.Location = New System.Drawing.Point(12, 132)
        Me.GroupBoxDSDPlaybackMethod.Name = "GroupBoxDSDPlaybackMethod"
        Me.GroupBoxDSDPlaybackMethod.Size = New System.Drawing.Size(300, 82)
        Me.GroupBoxDSDPlaybackMethod.TabIndex = 1
        Me.GroupBoxDSDPlaybackMethod.TabStop = False
        Me.GroupBoxDSDPlaybackMethod.Text = "DSD playback"
        '
        'RadioButtonDoP
        '
        Me.RadioButtonDoP.AutoSize = True
        Me.RadioButtonDoP.Location = New System.Drawing.Point(15, 24)
        Me.RadioButtonDoP.Name = "RadioButtonDoP"
        Me.RadioButtonDoP.TabIndex = 0
        Me.RadioButtonDoP.Text = "DoP (DSD over PCM)"
        Me.RadioButtonDoP.UseVisualStyleBackColor = True
        '
        'RadioButtonDSDtoPCM
        '
        Me.RadioButtonDSDtoPCM.AutoSize = True
        Me.RadioButtonDSDtoPCM.Location = New System.Drawing.Point(15, 52)
        Me.RadioButtonDSDtoPCM.Name = "RadioButtonDSDtoPCM"
        Me.RadioButtonDSDtoPCM.TabIndex = 1
        Me.RadioButtonDSDtoPCM.Text = "DSD to PCM"
        Me.RadioButtonDSDtoPCM.UseVisualStyleBackColor = True
        '
        'CheckBoxMediaRenderer
        '
        Me.CheckBoxMediaRenderer.AutoSize = True
        Me.CheckBoxMediaRenderer.Location = New System.Drawing.Point(27, 226)
        Me.CheckBoxMediaRenderer.Name = "CheckBoxMediaRenderer"
        Me.CheckBoxMediaRenderer.TabIndex = 2
        Me.CheckBoxMediaRenderer.Text = "Media Renderer"
        Me.CheckBoxMediaRenderer.UseVisualStyleBackColor = True
        '
        'CheckBoxMediaServer
        '
        Me.CheckBoxMediaServer.AutoSize = True
        Me.CheckBoxMediaServer.Location = New System.Drawing.Point(27, 254)
        Me.CheckBoxMediaServer.Name = "CheckBoxMediaServer"
        Me.CheckBoxMediaServer.TabIndex = 3
        Me.CheckBoxMediaServer.Text = "Media Server"
        Me.CheckBoxMediaServer.UseVisualStyleBackColor = True
        '
        'OK_Button
        '
        Me.OK_Button.Location = New System.Drawing.Point(130, 290)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(85, 30)
        Me.OK_Button.TabIndex = 4
        Me.OK_Button.Text = "OK"
        Me.OK_Button.UseVisualStyleBackColor = True
        '
        'Cancel_Button
        '
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(227, 290)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(85, 30)
        Me.Cancel_Button.TabIndex = 5
        Me.Cancel_Button.Text = "Cancel"
        Me.Cancel_Button.UseVisualStyleBackColor = True
        '
        'DialogSetupConfig
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(324, 332)
        Me.Controls.Add(Me.Cancel_Button)
        Me.Controls.Add(Me.OK_Button)
        Me.Controls.Add(Me.CheckBoxMediaServer)
        Me.Controls.Add(Me.CheckBoxMediaRenderer)
        Me.Controls.Add(Me.GroupBoxDSDPlaybackMethod)
        Me.Controls.Add(Me.GroupBoxSoundOutput)
        Me.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DialogSetupConfig"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Setup"
        Me.GroupBoxSoundOutput.ResumeLayout(False)
        Me.GroupBoxSoundOutput.PerformLayout()
        Me.GroupBoxDSDPlaybackMethod.ResumeLayout(False)
        Me.GroupBoxDSDPlaybackMethod.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents GroupBoxSoundOutput As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButtonDirectSound As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonWasapi As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonNetwork As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBoxDSDPlaybackMethod As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButtonDoP As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonDSDtoPCM As System.Windows.Forms.RadioButton
    Friend WithEvents CheckBoxMediaRenderer As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxMediaServer As System.Windows.Forms.CheckBox
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button

End Class
