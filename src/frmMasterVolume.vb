''' <summary>
''' Controls and their layout live in the designer half of this partial class. The window sets the
''' master level and mute of the system's default output device.
''' </summary>
Class frmMasterVolume
    Private WithEvents DrawVolume As DrawMasterVolumeBar
    Private pDevice As MMDevice

    Private Sub frmMasterVolume_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Takes the default playback endpoint for the multimedia role and keeps it in pDevice,
        ' which every handler below reads or writes.
        pDevice = New MMDeviceEnumerator().GetDefaultAudioEndpoint(DataFlow.Render, Role.Multimedia)
        DrawVolume = New DrawMasterVolumeBar(Me, PictureBoxVolume)
        DrawVolume.Volume = pDevice.AudioEndpointVolume.MasterVolumeLevelScalar
        ' Calling the handler directly sets the label and redraws the bar for the starting level;
        ' it also writes that same level back to the device.
        DrawVolume_ValueChaged(DrawVolume.Volume)
        ' Setting Checked raises CheckedChanged, which writes the same mute state back to the
        ' device.
        CheckBoxMute.Checked = pDevice.AudioEndpointVolume.Mute
    End Sub

    Private Sub frmMasterVolume_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        DrawVolume.Close()
    End Sub

    Private Sub DrawVolume_ValueChaged(Value As Single) Handles DrawVolume.ValueChaged
        ' The scalar runs from 0 to 1; for example, 0.456 gives Math.Round(45.6), so the label
        ' shows "46%".
        pDevice.AudioEndpointVolume.MasterVolumeLevelScalar = Value
        LabelVolume.Text = Math.Round(Value * 100) & "%"
        PictureBoxVolume.Refresh()
    End Sub

    Private Sub ButtonVolumeDown_Large_Click(sender As Object, e As EventArgs) Handles ButtonVolumeDown_Large.Click
        ' The buttons change only the bar's Volume; the device level itself is written only in
        ' DrawVolume_ValueChaged.
        DrawVolume.Volume -= DrawVolume.LargeChange
    End Sub

    Private Sub ButtonVolumeDown_Click(sender As Object, e As EventArgs) Handles ButtonVolumeDown.Click
        DrawVolume.Volume -= DrawVolume.SmallChange
    End Sub

    Private Sub ButtonVolumeUp_Click(sender As Object, e As EventArgs) Handles ButtonVolumeUp.Click
        DrawVolume.Volume += DrawVolume.SmallChange
    End Sub

    Private Sub ButtonVolumeUp_Large_Click(sender As Object, e As EventArgs) Handles ButtonVolumeUp_Large.Click
        DrawVolume.Volume += DrawVolume.LargeChange
    End Sub

    Private Sub CheckBoxMute_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxMute.CheckedChanged
        ' Mute is set apart from the level, so unmuting brings back the previous volume.
        pDevice.AudioEndpointVolume.Mute = CheckBoxMute.Checked
    End Sub
End Class
