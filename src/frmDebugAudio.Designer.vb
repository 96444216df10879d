<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDebugAudio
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
    '코드 편집기를 사용하여 수정하지 마십시오.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.RTB = New System.Windows.Forms.RichTextBox()
        Me.ButtonClearText = New System.Windows.Forms.Button()
        Me.CheckBoxUpdate = New System.Windows.Forms.CheckBox()
        Me.TimerCheckMessage = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'RTB
        '
        Me.RTB.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom)  _
            Or System.Windows.Forms.AnchorStyles.Left)  _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.RTB.Font = New System.Drawing.Font("굴림", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(129,Byte))
        Me.RTB.Location = New System.Drawing.Point(2, 31)
        Me.RTB.Name = "RTB"
        Me.RTB.Size = New System.Drawing.Size(675, 385)
        Me.RTB.TabIndex = 0
        Me.RTB.Text = ""
        '
        'ButtonClearText
        '
        Me.ButtonClearText.Location = New System.Drawing.Point(2, 3)
        Me.ButtonClearText.Name = "ButtonClearText"
        Me.ButtonClearText.Size = New System.Drawing.Size(98, 22)
        Me.ButtonClearText.TabIndex = 1
        Me.ButtonClearText.Text = "Clear"
        Me.ButtonClearText.UseVisualStyleBackColor = true
        '
        'CheckBoxUpdate
        '
        Me.CheckBoxUpdate.AutoSize = true
        Me.CheckBoxUpdate.Checked = true
        Me.CheckBoxUpdate.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxUpdate.Location = New System.Drawing.Point(106, 9)
        Me.CheckBoxUpdate.Name = "CheckBoxUpdate"
        Me.CheckBoxUpdate.Size = New System.Drawing.Size(63, 16)
        Me.CheckBoxUpdate.TabIndex = 2
        Me.CheckBoxUpdate.Text = "Update"
        Me.CheckBoxUpdate.UseVisualStyleBackColor = true
        '
        'frmDebugAudio
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7!, 12!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(682, 418)
        Me.Controls.Add(Me.CheckBoxUpdate)
        Me.Controls.Add(Me.ButtonClearText)
        Me.Controls.Add(Me.RTB)
        Me.Name = "frmDebugAudio"
        Me.ShowIcon = false
        Me.Text = "Debug"
        Me.TopMost = true
        Me.ResumeLayout(false)
        Me.PerformLayout

End Sub

    Friend WithEvents RTB As System.Windows.Forms.RichTextBox
    Friend WithEvents ButtonClearText As System.Windows.Forms.Button
    Friend WithEvents CheckBoxUpdate As System.Windows.Forms.CheckBox
    Friend WithEvents TimerCheckMessage As System.Windows.Forms.Timer
End Class
