Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' The Internet Radio menu's window: the stations kept in InternetRadio.xml beside the config, and
''' the chosen station's stream played through the main window's player.
''' </summary>
Public Class frmInternetRadio
    Private Channels As New List(Of InternetRadioChannel_type)

    Private Function ChannelsFilename() As String
        Return AppPath & "InternetRadio.xml"
    End Function

    Private Sub frmInternetRadio_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If File.Exists(ChannelsFilename) Then
            Using fs As New FileStream(ChannelsFilename, FileMode.Open, FileAccess.Read)
                Channels = CType(New XmlSerializer(GetType(List(Of InternetRadioChannel_type))).Deserialize(fs), List(Of InternetRadioChannel_type))
            End Using
        End If
        For Each Channel In Channels
            ListBoxChannel.Items.Add(Channel.name)
        Next
    End Sub

    Private Sub SaveChannels()
        Using fs As New FileStream(ChannelsFilename, FileMode.Create, FileAccess.Write)
            Dim xs As New XmlSerializer(GetType(List(Of InternetRadioChannel_type)))
            xs.Serialize(fs, Channels)
        End Using
    End Sub

    Private Sub ButtonAdd_Click(sender As Object, e As EventArgs) Handles ButtonAdd.Click
        If TextBoxName.Text = "" Or TextBoxURL.Text = "" Then Exit Sub
        Channels.Add(New InternetRadioChannel_type(TextBoxName.Text, TextBoxURL.Text))
        ListBoxChannel.Items.Add(TextBoxName.Text)
        SaveChannels()
    End Sub

    Private Sub ButtonDelete_Click(sender As Object, e As EventArgs) Handles ButtonDelete.Click
        Dim Index As Integer = ListBoxChannel.SelectedIndex
        If Index < 0 Then Exit Sub
        Channels.RemoveAt(Index)
        ListBoxChannel.Items.RemoveAt(Index)
        SaveChannels()
    End Sub

    ''' <summary>
    ''' The main window's player opens the stream by its URL; the local player finds the stream's
    ''' format itself, so the type passed is only the usual one of radio streams.
    ''' </summary>
    Private Sub ButtonPlay_Click(sender As Object, e As EventArgs) Handles ButtonPlay.Click, ListBoxChannel.DoubleClick
        Dim Index As Integer = ListBoxChannel.SelectedIndex
        If Index < 0 Then Exit Sub
        Dim Main As frmMain = CType(Me.Owner, frmMain)
        Main.StopAudio()
        If Main.AudioPlayer Is Nothing Then
            If Main.ChangeSoundDriver(cConfig.Values.SoundOutput) = False Then Exit Sub
        End If
        Try
            Main.AudioPlayer.Open(New Uri(Channels(Index).URL), UPnPCommon.AudioFilenameExtension_Enum.MP3)
            Main.AudioPlayer.PlayAudio()
        Catch ex As Exception
            SetError(ex.Message, Channels(Index).name)
        End Try
    End Sub
End Class
