' Hosts a local UPnP media server. When the form loads, it scans a music folder into album data
' and starts an HTTP server. It then builds a media-server root device from that server's location
' URI, so the server has to start first. The root device, an event notifier and the web server are
' linked together, and SSDP is created for the device. A message panel with a progress bar and a
' cancel button covers the folder scan, and closing the form stops the web server before it closes
' the SSDP socket.
Imports Un4seen.Bass
Imports System.Text

Public Class frmUPnPMediaServer

    Private WithEvents MediaServerWebServer As UPnPHttpServer ' 로컬 미디어 서버 웹 서버 객체
    Private MediaServerRootDevice As UPnPRootDevice ' 로컬 미디어 서버 UPnP Root Devcie
    Private MediaServerUPnPEvent As UPnPEventNotify ' 로컬 미디어 서버 UPnP Event 관리 객체
    Private MediaServerSSDP As UPnPSSDP ' 로컬 미디어 서버 UPnP SSDP 관리 객체

    Public WithEvents AlbumInfo As AlbumnInfo
    Public WithEvents CacheManager As AlbumnCacheManager


    ''' <summary>
    ''' Only the cancel button sets this to True, and every ShowPanel call resets it to False, so
    ''' each new panel starts uncancelled.
    ''' </summary>
    Public bForceLoadingCancel As Boolean = False


    Private Sub ClearAlbumnInfo()
        AlbumInfo.Clear()
    End Sub

    Private Sub LoadAlbum()

        ' Both objects are replaced on each call, so earlier album data and cache are dropped.
        ' AlbumInfo must exist before OpenAlbumInfo runs, because that method calls into it.
        AlbumInfo = New AlbumnInfo

        CacheManager = New AlbumnCacheManager

        ' The music folder is fixed here and no secondary folder is given.
        OpenAlbumInfo("C:\music", "")

    End Sub

#Region "Panel controls"


    '
    ' 메세지 Panel을 표시합니다.
    '
    Public Sub ShowPanel(Message As String, bProgressVisible As Boolean, Optional bEnableCancel As Boolean = False)


        ' The panel is hidden while it is placed and filled, then shown again at the end, so it
        ' appears once in its final state.
        PanelMessage.Visible = False
        PanelMessage.BringToFront()

        ' Integer division centres the panel horizontally and puts its top one panel height above
        ' the form's middle. For example, form height 600 and panel height 100 give y = 300 - 100
        ' = 200.
        PanelMessage.Location = New Point((Me.Width \ 2) - (PanelMessage.Width \ 2), (Me.Height \ 2) - PanelMessage.Height)

        lblProgressMessage.Visible = True

        If bEnableCancel = True Then
            ButtonPanelCancel.Enabled = bEnableCancel
            bForceLoadingCancel = False
            ButtonPanelCancel.Text = rm.GetString("Common.Cancel")
        Else
            ButtonPanelCancel.Enabled = bEnableCancel
            bForceLoadingCancel = False
            ButtonPanelCancel.Text = rm.GetString("Common.Cancel")
        End If

        ProgressLoading.Visible = bProgressVisible

        ' Progress restarts at 0 for every new message.
        SetPanelProgressiveValue(0)

        SetPanelMessage(Message)

        PanelMessage.Visible = True

        ' Refresh repaints the panel now, before the caller's long work on the UI thread begins.
        RefreshPanel()

    End Sub

    '
    ' PanelMessage를 숨깁니다.
    '
    Public Sub HidePanel()
        PanelMessage.Visible = False
    End Sub

    '
    ' PanelMessage를 새로고침 합니다.
    '
    Public Sub RefreshPanel()
        PanelMessage.Refresh()
    End Sub

    '
    ' messagepanel의 메세지를 설정합니다.
    '
    Public Sub SetPanelMessage(Message As String)
        lblProgressMessage.Text = Message
    End Sub

    '
    ' Progressbar 값을 세팅합니다.
    '
    Public Sub SetPanelProgressiveValue(value As Long)
        ' CInt throws OverflowException outside the Integer range, and the progress bar rejects
        ' values outside its Minimum to Maximum range.
        ProgressLoading.Value = CInt(value)
    End Sub

#End Region

    ' 로딩취소
    Private Sub ButtonPanelCancel_Click(sender As Object, e As EventArgs) Handles ButtonPanelCancel.Click
        bForceLoadingCancel = True
    End Sub

    Private Function WaitDriveReady(Path As String, TimeOutInSec As Integer) As Boolean
        Return False
    End Function

    '
    ' 앨범 정보 폴더를 오픈합니다.
    '
    Public Sub OpenAlbumInfo(PrimaryMusicFolder As String, SecondaryMusicFolder As String)

        Dim sw As Stopwatch
        sw = New Stopwatch()
        sw.Reset()
        sw.Start()

        ' Static keeps this value across calls, so the drive wait is tried at most once for the
        ' form's lifetime. Both paths below clear it.
        Static bWaitDriveOnce As Boolean = True


        Dim c As Integer
        Dim bEmptyFolder As Boolean
        Dim bIsDriveReady As Boolean
        Dim LoadingMusicFolderFile As Integer

        bEmptyFolder = False
        bIsDriveReady = False

        ' 메인 폴더 유효 여부를 확인한다.
        Try
            ' If checking the folder throws, the folder is treated as empty instead of missing.
            bIsDriveReady = System.IO.Directory.Exists(PrimaryMusicFolder)
        Catch ex As Exception
            bEmptyFolder = True ' 빈폴더
        End Try

        ' 메인 폴더의 엑세스 권한을 확인한다.
        If bIsDriveReady = True Then

            ' Without read and write access, the scan is abandoned with an error and the current
            ' album data is left unchanged.
            If AlbumInfo.GetFolderAccessRight(PrimaryMusicFolder) = False Then
                Dim sMsg As String
                sMsg = String.Format(rm.GetString("frmAlbumnView.No Read & Write Access Right on {0} folder"), PrimaryMusicFolder)
                SetError(sMsg, "Folder Access Right Error")
                Exit Sub
            End If

        End If

        ' The Trim call needs a non-Nothing folder string from the caller.
        If PrimaryMusicFolder.Trim = "" Then bEmptyFolder = True

        ' A missing or blank folder clears the album data first. DoEvents then processes pending
        ' window messages before any wait.
        If bIsDriveReady = False Or bEmptyFolder = True Then
            Call Me.ClearAlbumnInfo() ' 앨범 정보를 클리어한다.
            Application.DoEvents()

            If bEmptyFolder = False AndAlso bWaitDriveOnce = True Then
                bIsDriveReady = WaitDriveReady(PrimaryMusicFolder, 40)
            End If
            bWaitDriveOnce = False

            ' If the folder is still unavailable, the method ends with the album data cleared and
            ' no panel shown.
            If bIsDriveReady = False Then
                Exit Sub
            End If

        End If

        bWaitDriveOnce = False

        GC.Collect()
        ' ShowPanel already sets this message and zeroes the progress. The following Update paints
        ' the panel so it stays visible during the scan.
        ShowPanel(rm.GetString("AlbumnView.ScanDisk"), True, True)
        lblProgressMessage.Text = rm.GetString("AlbumnView.ScanDisk")
        ProgressLoading.Value = 0 ' wait
        PanelMessage.Update()

        LoadingMusicFolderFile = 0

        With AlbumInfo
            ' The progress bar is passed to the scan, which updates it itself while reading both
            ' folders.
            .MusicFolderScanRead(PrimaryMusicFolder, SecondaryMusicFolder, ProgressLoading, False, Nothing, LoadingMusicFolderFile, True)
        End With


        Call HidePanel()

        ' 로딩이 다 끝났으면 아티스트명 소팅
        AlbumnInfo.AlbumnInfoList.Sort(AddressOf AlbumnInfo.CompareByArtist)

        ' 순서대로 번호 매기기
        Dim AlbumnListID As List(Of Integer)

        AlbumnListID = New List(Of Integer)

        For c = 0 To AlbumnInfo.AlbumnCount - 1
            AlbumnListID.Add(c)
        Next

    End Sub

    '
    ' 플레이 리스트로부터 해당 딕렉토리를 생성합니다.
    '
    Public Sub CreateContentDirectoryFromPlaylist(sPlaylist As List(Of String))

        ' Each playlist line is decoded into a track record in order, and the whole list goes to
        ' the content directory under the server's current URI. This needs MediaServerRootDevice
        ' and MediaServerWebServer, so it only works after the form has loaded.
        Dim tracks As New List(Of PlaylistFormatter.TrackInfo_Type)
        Dim c As Integer

        For c = 0 To sPlaylist.Count - 1
            tracks.Add(PlaylistFormatter.Decode(sPlaylist.Item(c)))
        Next

        MediaServerRootDevice.ContentDirectory.CreatePlaylistContainerAndItems(MediaServerWebServer.GetLocationURI(), tracks)

    End Sub

    Private Sub frmUPnPMediaServer_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' 웹 서버의 서비스 중단
        If MediaServerWebServer IsNot Nothing Then
            ' The web server is stopped before the SSDP socket is closed. The short sleep gives
            ' the stop a moment before the next step.
            MediaServerWebServer.StopServer()
        End If
        Threading.Thread.Sleep(100)

        ' SSDP 관련
        If MediaServerSSDP IsNot Nothing Then
            MediaServerSSDP.CloseSocket()
        End If
    End Sub

    Private Sub frmUPnPMediaServer_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' 미디어 라이브러리 로딩
        Call LoadAlbum()

        ' 미디어 서버 설정
        'WARNING : MediaServerWebServer.StartServer(8080) : The process cannot access the file bacause it is being used by another process.
        ' 현재 지역링크 포트와 동일포트에서 실행중이면 접속액세스권한이 없다.
        ' 기본으로 설정된 포트가 기존 프로세스에 의해 점유된 포트라면 빈포트를 배정받는다.
        MediaServerWebServer = New UPnPHttpServer

        ' The returned port is the one actually in use, which may differ from the configured one
        ' when that port is taken.
        Dim iRetPortNumber As UInt32 = MediaServerWebServer.StartServer(cConfig.Values.MediaServer_Port)

        Debug.Print(MediaServerWebServer.GetLocationURI().ToString & " 서버 시작됨")

        If cConfig.Values.MediaServer_Port <> iRetPortNumber Then
            ' 포트 번호가 새로운 번호를 할당받은 경우
            Debug.Print("웹 서버의 포트 번호가 새롭게 할당되었습니다.")
            ' The assigned port is saved so the next start asks for it. For example, if 8080 is
            ' busy and another port is returned, that other port is stored.
            cConfig.Values.MediaServer_Port = iRetPortNumber
            cConfig.Save()
        End If

        ' The root device takes the running server's URI, so it must be created after StartServer.
        MediaServerRootDevice = New UPnPRootDevice(Me.MediaServerWebServer.GetLocationURI())
        With MediaServerRootDevice
            .SetAsMediaServer()
            ' Icons are registered under these paths on the server.
            .AddIcon(My.Resources.Talviren32x32, "/Talviren32x32.png")
            .AddIcon(My.Resources.Talviren64x64, "/Talviren64x64.png")
            .ContentDirectory.CreateMusicAlbumContainerAndItems(MediaServerWebServer.GetLocationURI)
        End With
        MediaServerUPnPEvent = New UPnPEventNotify(UPnPRootDevice.UPnPDeviceType_enum.MediaServer)

        ' The device and event notifier are attached to the web server, and the second argument is
        ' left empty.
        MediaServerWebServer.SetImportantDevice(MediaServerRootDevice, Nothing, MediaServerUPnPEvent)

        ' SSDP is created only once, and an existing instance is kept.
        If Me.MediaServerSSDP Is Nothing Then
            MediaServerSSDP = New UPnPSSDP(MediaServerRootDevice)
        End If

        Debug.Print("Media Server의 UUID: " & MediaServerWebServer.RootDevice.UUID.ToString)


    End Sub
End Class
