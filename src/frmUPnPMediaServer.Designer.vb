<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUPnPMediaServer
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
        Me.lblProgressMessage = New System.Windows.Forms.Label()
        Me.ProgressLoading = New System.Windows.Forms.ProgressBar()
        Me.ButtonPanelCancel = New System.Windows.Forms.Button()
        Me.PanelMessage = New System.Windows.Forms.Panel()
        Me.PanelMessage.SuspendLayout()
        Me.SuspendLayout()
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
        Me.PanelMessage.Location = New System.Drawing.Point(114, 155)
        Me.PanelMessage.Name = "PanelMessage"
        Me.PanelMessage.Size = New System.Drawing.Size(430, 79)
        Me.PanelMessage.TabIndex = 23
        Me.PanelMessage.Visible = False
        '
        'frmUPnPMediaServer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(659, 388)
        Me.Controls.Add(Me.PanelMessage)
        Me.Font = New System.Drawing.Font("맑은 고딕", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(129, Byte))
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.Name = "frmUPnPMediaServer"
        Me.Text = "frmUPnPMediaServer"
        Me.PanelMessage.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblProgressMessage As System.Windows.Forms.Label
    Friend WithEvents ProgressLoading As System.Windows.Forms.ProgressBar
    Friend WithEvents ButtonPanelCancel As System.Windows.Forms.Button
    Friend WithEvents PanelMessage As System.Windows.Forms.Panel
End Class
