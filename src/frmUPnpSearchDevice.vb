' Searches the network for UPnP media renderers, lists them with their icons and returns the one
' the user picks through SeletedUPnPRenderder and DialogResult. Load runs Init to show a waiting
' state, and then the single tick of TimerDelayRun calls DelayRun, which performs the search,
' fills PlayerList and starts asynchronous icon downloads. The download callbacks are marshalled
' back to the UI thread and replace placeholder images by list index. OK or a double-click runs
' SelectDevice, while Rescan repeats Init and DelayRun directly.
Imports System.Net
Imports Bespoke.Common
Imports System.Net.Sockets

Public Class frmUPnpSearchDevice

    ''' <summary>
    ''' Init resets this to Nothing, and only SelectDevice sets it, right before it sets
    ''' DialogResult to OK.
    ''' </summary>
    Public SeletedUPnPRenderder As UPnPRootDevice
    Public SSDP As UPnPSearchDevice

    Private SsdpResultReceive As HashSet(Of Tuple(Of Uri, UPnPSSDP.SsdpSearchTrarget_Enum))
    ''' <summary>
    ''' SOAP 요청 객체
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents SOAPRequest As UPnPSOAPRequest


    ''' <summary>
    ''' Element i matches row i of PlayerList and image i of ImageListICON, and the icon callbacks
    ''' rely on that pairing.
    ''' </summary>
    Private UPnPMediaRendererList As List(Of UPnPRootDevice)

    ''' <summary>
    ''' SSDP 명령을 보내서 장치 목록을 새로 구한다.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SearchDeviceList() As Boolean
        ' This call runs on the UI thread and returns only when the search ends, which is why Init
        ' first shows the wait cursor and pumps messages.
        Me.UPnPMediaRendererList = SSDP.SearchDevice(UPnPSearchDevice.SsdpSearchTrarget_Enum.MediaRenderer, 2, Nothing)

        If UPnPMediaRendererList.Count >= 0 Then
            For Each it In UPnPMediaRendererList
                Dim locationURI As String = it.LocationURI.ToString
                If locationURI.ToUpper.StartsWith("HTTP://") Then
                    locationURI = locationURI.Remove(0, "HTTP://".Count)
                End If
                If locationURI.EndsWith("/") Then
                    locationURI = locationURI.Remove(locationURI.Count - 1, 1)
                End If
                AddDeviceList(it.device.friendlyName, locationURI)
            Next
        End If
        ' This must run after the rows are added, because it sets Items(i).ImageIndex for every
        ' renderer.
        AsyncReadDeviceIcon()

        If UPnPMediaRendererList.Count = 0 Then
            LabelTitle.Text = mCommon.rm.GetString("UPnP.NetworkPlayerNotFound")
            Return False
        End If
        LabelTitle.Text = mCommon.rm.GetString("UPnP.NetworkPlayerFound")
        Return True
    End Function

    ''' <summary>
    ''' 장치를 List 에 추가
    ''' </summary>
    ''' <param name="PlayerName"></param>
    ''' <param name="IPaddress"></param>
    ''' <remarks></remarks>
    Private Sub AddDeviceList(ByVal PlayerName As String, ByVal IPaddress As String)
        With PlayerList
            ' The format "{0:0#}" pads the row number to two digits, so 1 becomes "01". Image 0
            ' stays in place until AsyncReadDeviceIcon assigns an image to each row.
            Dim itm As New ListViewItem({"", String.Format("{0:0#}", PlayerList.Items.Count + 1), PlayerName, IPaddress})
            .Items.Add(itm)
            .Items(PlayerList.Items.Count - 1).ImageIndex = 0
            .Focus()
            ' Each add reselects the first row, so the first device found is the default for OK.
            .Items(0).Selected = True
        End With
    End Sub

    Private WithEvents AsyncImageReader As AsyncImageReader
    Private Sub AsyncReadDeviceIcon()
        Me.ImageListICON.Images.Clear()
        If Me.AsyncImageReader Is Nothing Then
            Me.AsyncImageReader = New AsyncImageReader
        End If
        Me.ImageListICON.Images.Clear()

        For i As Integer = 0 To Me.UPnPMediaRendererList.Count - 1
            ' A white placeholder keeps image i in place when there is no icon URI or when the
            ' download fails.
            Dim bmp As Bitmap = New System.Drawing.Bitmap(Me.ImageListICON.ImageSize.Width, Me.ImageListICON.ImageSize.Height)
            Dim g As Graphics = Graphics.FromImage(bmp)
            g.FillRectangle(Brushes.White, 0, 0, Me.ImageListICON.ImageSize.Width, Me.ImageListICON.ImageSize.Height)
            g.Dispose()
            Me.ImageListICON.Images.Add(bmp)
            Me.PlayerList.Items(i).ImageIndex = i
            Dim IconURI As Uri = Me.UPnPMediaRendererList(i).GetBestFitSizeIconURI(Me.ImageListICON.ImageSize)
            If IconURI IsNot Nothing Then
                Me.AsyncImageReader.LoadImageAsync(IconURI, i)
            End If
        Next
    End Sub


    Private Delegate Sub AsyncImageReaderReadComplete(image As Image, imageURI As Uri, ListIndex As Integer)
    Private Sub AsyncImageReader_ReadComplete(image As Image, imageURI As Uri, ListIndex As Integer) Handles AsyncImageReader.ReadComplete
        If Me.InvokeRequired Then ' 컴트롤 쓰레드에서 실해 하지 않았으면 다시 컴트롤 쓰레드로 실행
            Dim args() As Object = {image, imageURI, ListIndex}
            Dim d As New AsyncImageReaderReadComplete(AddressOf AsyncImageReader_ReadComplete)
            ' Invoke blocks the worker thread until this same handler has run on the UI thread
            ' with the same arguments.
            Me.Invoke(d, args)
            Exit Sub
        End If
        SyncLock Me.ImageListICON
            If image Is Nothing Then Return
            ' An icon of an earlier scan, come after Rescan cleared or refilled the rows, is dropped.
            If ListIndex >= Me.PlayerList.Items.Count OrElse Not imageURI.Equals(Me.UPnPMediaRendererList(ListIndex).GetBestFitSizeIconURI(Me.ImageListICON.ImageSize)) Then Return
            ' The downloaded image replaces the placeholder at the same index after being resized
            ' to the list's 32x32 size, and the row is then refreshed to redraw it.
            Me.ImageListICON.Images(ListIndex) = mCommon.ResizeImage(image, Me.ImageListICON.ImageSize, True)
            System.Diagnostics.Debug.Print("색인 번호:" & ListIndex.ToString)
            SyncLock Me.PlayerList
                Me.PlayerList.Items(ListIndex).ImageIndex = ListIndex
                Me.PlayerList.Refresh()
            End SyncLock
        End SyncLock

    End Sub
    Private Delegate Sub AsyncImageReaderReadFail(imageURI As Uri, ListIndex As Integer)
    ''' <summary>
    ''' This handler only marshals to the UI thread, so a failed download leaves the white
    ''' placeholder in place.
    ''' </summary>
    Private Sub AsyncImageReader_ReadFail(imageURI As Uri, ListIndex As Integer) Handles AsyncImageReader.ReadFail
        If Me.InvokeRequired Then ' 컴트롤 쓰레드에서 실해 하지 않았으면 다시 컴트롤 쓰레드로 실행
            Dim args() As Object = {imageURI, ListIndex}
            Dim d As New AsyncImageReaderReadFail(AddressOf AsyncImageReader_ReadFail)
            Me.Invoke(d, args)
            Exit Sub
        End If

    End Sub


    ''' <summary>
    ''' 선택된 사용자를 선택 한다.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SelectDevice()
        ' With no devices, the dialog closes as Cancel.
        If PlayerList.Items.Count = 0 Then
            DialogResult = System.Windows.Forms.DialogResult.Cancel
            Close()
            Return
        End If
        Dim selectIndex As Integer = -1
        ' A single device is chosen even when nothing is selected. With several rows and no
        ' selection, the method returns and the form stays open.
        If PlayerList.Items.Count = 1 Then
            selectIndex = 0
        End If

        If PlayerList.SelectedItems.Count > 0 Then
            selectIndex = PlayerList.SelectedIndices(0)
        End If

        If selectIndex < 0 Then
            Return
        End If

        ' This trims the renderer list down to the chosen entry. With 4 devices and selectIndex 2,
        ' the first loop removes index 3 once and the second removes index 0 twice, leaving the
        ' third device at index 0.
        For i As Integer = selectIndex + 1 To UPnPMediaRendererList.Count - 1
            UPnPMediaRendererList.RemoveAt(selectIndex + 1)
        Next
        For i As Integer = 0 To selectIndex - 1
            UPnPMediaRendererList.RemoveAt(0)
        Next

        SeletedUPnPRenderder = UPnPMediaRendererList(0)
        DialogResult = System.Windows.Forms.DialogResult.OK
        Close()
        Return

    End Sub


    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        SelectDevice()
    End Sub

    Private Sub ButtonRescan_Click(sender As Object, e As EventArgs) Handles cmdRescan.Click
        ' Rescan skips the timer, because the DoEvents call in Init paints the searching state
        ' before DelayRun occupies the thread.
        Init()
        DelayRun()
    End Sub

    Private Sub PlayerList_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles PlayerList.MouseDoubleClick
        SelectDevice()
    End Sub

    Private Sub InitListViewControl()
        With Me.ImageListICON
            ' This size is also the one passed to GetBestFitSizeIconURI and ResizeImage.
            .ImageSize = New System.Drawing.Size(32, 32)
        End With

#Region "Init ListViewControl"
        ' Init ListViewControl
        With PlayerList
            ' Clear also removes the columns, so they can be re-added on every Init without
            ' duplicates.
            .Clear()
            .View = View.Details
            .Scrollable = True
            .FullRowSelect = True
            .MultiSelect = False
            .GridLines = True
            .HeaderStyle = ColumnHeaderStyle.Nonclickable
            .SmallImageList = ImageListICON
            .Columns.Add(" ",
                         CInt(.Width * 0.08), HorizontalAlignment.Center)
            .Columns.Add(" ",
                         CInt(.Width * 0.1), HorizontalAlignment.Center)
            .Columns.Add(mCommon.rm.GetString("UPnP.DeviceName"),
                         CInt(.Width * 0.55), HorizontalAlignment.Left)
            .Columns.Add(mCommon.rm.GetString("UPnP.IPAddress"),
                         CInt(.Width * 0.25), HorizontalAlignment.Left)
        End With
        ' Init ListViewControl End
#End Region
    End Sub

    Private Sub DisplayPanelMessage(Message As String, bVisible As Boolean)
        LabelPanelMessage.Text = Message
        PanelMessage.Visible = bVisible
    End Sub

    Private Sub DelayRun()
        ' Each scan creates a new search object. Both branches hide the panel, because
        ' SearchDeviceList has already written the found or not-found text to LabelTitle.
        SSDP = New UPnPSearchDevice
        If SearchDeviceList() = True Then
            DisplayPanelMessage("", False)
        Else
            DisplayPanelMessage(mCommon.rm.GetString("UPnP.NetworkPlayerNotFound"), False)
        End If
        Me.Cursor = Cursors.Default

        ' Init disabled these buttons, and they come back only after the search finishes, so
        ' neither button can be clicked during a search.
        cmdOK.Enabled = True
        cmdRescan.Enabled = True
    End Sub

    Private Sub TimerDelayRun_Tick(sender As Object, e As EventArgs) Handles TimerDelayRun.Tick
        TimerDelayRun.Stop()
        TimerDelayRun.Enabled = False
        DelayRun()
    End Sub

    Private Sub Init()
        SeletedUPnPRenderder = Nothing
        Me.Text = mCommon.rm.GetString("UPnP.SearchNetworkPlayer")
        LabelTitle.Text = mCommon.rm.GetString("UPnP.SearchingNetwork")
        cmdOK.Text = mCommon.rm.GetString("Common.OK")
        cmdRescan.Text = mCommon.rm.GetString("Common.Rescan")
        InitListViewControl()
        cmdOK.Enabled = False
        cmdRescan.Enabled = False
        Me.Cursor = Cursors.WaitCursor
        DisplayPanelMessage(mCommon.rm.GetString("UPnP.SearchingNetwork"), True)
        Me.Show()
        ' Showing the form and pumping messages lets it paint its searching state before the
        ' search runs on this same thread.
        System.Windows.Forms.Application.DoEvents()
    End Sub
    Private Sub frmSearchUPnPNetworkPlayer_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Init()

        ' The search is deferred to the timer so that Load can return and the form can paint
        ' first, and the tick handler stops the timer so it fires once.
        TimerDelayRun.Enabled = True
        TimerDelayRun.Start()
    End Sub

End Class
