' Keeps the main form's playlist, which is shown as ListView rows and held as PlayListFilepath, a
' list of strings made by PlaylistFormatter.Encode. Files dropped from outside, chosen in the open
' dialog or written by the DoP test menu all reach AddPlayListWithFileList, which reads each
' file's header by extension, adds one row and one encoded entry per track, and skips files it
' cannot read. Edits copy PlayListFilepath before and after the change and pass both copies to
' UndoRedo, and after a reorder or delete RecalcListViewTrackNo rewrites the track numbers. The
' file also saves and loads the list as XML, resets the audio device and sets the localized
' captions.
Imports System.Web
Imports System.Threading

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


#Region "Play List Drag Drop"

    ''' <summary>
    ''' Handles two kinds of drop: an array of file paths from outside, or a List(Of ListViewItem)
    ''' taken from this same list, which reorders the rows.
    ''' </summary>
    Private Sub ListViewDragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles ListView.DragDrop
        ' GetData returns Nothing when the drop holds no FileDrop data, and then the branch below
        ' handles an internal row move.
        Dim paths() As String = e.Data.GetData(DataFormats.FileDrop)

        If paths Is Nothing Then
            Dim targetListView As ListView = CType(sender, ListView)

            '파일이 날라온 게 아니고 playlist 내부에서 끄집어 낸 것이냐
            Dim selectedItems = CType(e.Data.GetData("System.Collections.Generic.List(Of System.Windows.Forms.ListViewItem)"), List(Of ListViewItem))
            If selectedItems Is Nothing Then
                Return
            End If

            ' 드래그한 위치에 Item이 없으면 nothing
            ' View에 마우스를 놨으므로 좌표 변환할 때 View 기준으로 변환
            Dim clientPt As Point = targetListView.PointToClient(New Point(e.X, e.Y))
            ' GetItemAt returns Nothing when the drop lands below the last row, and then the moved
            ' rows are appended at the end.
            Dim target As ListViewItem = targetListView.GetItemAt(clientPt.X, clientPt.Y)

            Dim target_index As Integer
            If target IsNot Nothing Then
                target_index = target.Index
            End If

            ' 선택된 항목 중 target Item이 있으면 Ignore
            For Each sItem In selectedItems
                ' Column 0 holds the 1-based track number that RecalcListViewTrackNo keeps in step
                ' with the row position, so "03" gives index 2, which can be compared with the
                ' target's index.
                Dim selected_index As Double = Val(sItem.Text) - 1
                ' Dropping a selection onto one of its own rows does nothing, which keeps a row
                ' from being inserted relative to itself.
                If target IsNot Nothing AndAlso selected_index = target_index Then
                    Return
                End If
            Next

            ' Listview에서 선택된 Item을 삭제
            For Each sItem In selectedItems
                targetListView.Items.Remove(sItem)
            Next
            ' Rows taken from above the target moved it up, so its index is read again.
            If target IsNot Nothing Then target_index = target.Index
            ' The list is copied before any insertion so that the undo entry keeps the order from
            ' before the move.
            Dim OldPlaylist As List(Of String) = PlayListFilepath.ToList

            ' target 위치에 삭제한 Item을 삽입
            For Each sItem In selectedItems
                ' A row built from the texts: under Mono a Clone put into the list is drawn with its old sub-items.
                Dim addItem As New ListViewItem(ConvListViewItemToStringArray(sItem))
                If target Is Nothing Then
                    targetListView.Items.Add(addItem)
                Else
                    ' Example: rows 0 to 4, rows 0 and 1 dragged onto row 3. After the removals
                    ' row 3 is at index 1, so the rows go in at 1 and then 2, ahead of the target.
                    targetListView.Items.Insert(target_index, addItem)
                    targetListView.Items.Remove(sItem)
                    ' Advancing the index keeps several dropped rows in their original relative
                    ' order before the target.
                    target_index = target_index + 1
                End If
            Next
            ' Column 0 holds the track number, so it is rewritten after any reorder; this also
            ' reorders PlayListFilepath, which the undo step records.
            RecalcListViewTrackNo()
            Dim NewPlaylist As List(Of String) = PlayListFilepath.ToList
            UndoRedo.AddItem(New UndoRedoItemDefine(UndoRedoItemDefine.EdittypeDefine.Add,
                                        OldPlaylist, NewPlaylist))
            ' DoEvents lets the list repaint before the handler returns.
            Windows.Forms.Application.DoEvents()
            Return
        End If

        ' An external drop adds to the current list without clearing it.
        DragDropPaths(paths, False)
        Return

    End Sub

    ''' <summary>
    ''' Splits the dropped paths into folders and files, orders each through 트랙번호형식파일소트처리, adds the
    ''' result, and records one undo entry that holds the list from before any clearing.
    ''' </summary>
    Private Sub DragDropPaths(paths() As String, bClearPlayList As Boolean)
        If paths IsNot Nothing Then
            ' The copy is taken before ClearPlaylist so that undo can bring back the list that was
            ' cleared.
            Dim OldPlaylist = PlayListFilepath.ToList

            If bClearPlayList Then
                ClearPlaylist()
            End If

            Dim DroppedFolders As New List(Of String)
            Dim DroppedFiles As New List(Of String)
            Dim OtherAudioFiles As New List(Of String)
            ' DropFoler_이름_sort fills the two lists that are passed in, so they must be new and
            ' empty here.
            DropFoler_이름_sort(paths, DroppedFolders, DroppedFiles)
            For i = 0 To DroppedFolders.Count - 1
                ' Each folder goes through 트랙번호형식파일소트처리 as its own one-element array. All dropped
                ' files go through it together below.
                Dim OneFolder(0) As String
                OneFolder(0) = DroppedFolders.Item(i)
                Dim Files = 트랙번호형식파일소트처리(OneFolder)
                OtherAudioFiles.AddRange(Files)
            Next
            Dim Files1 = 트랙번호형식파일소트처리(DroppedFiles.ToArray())
            OtherAudioFiles.AddRange(Files1)

            ' Folder contents are added first in folder order, followed by the loose files.
            AddPlayListWithFileList(OtherAudioFiles)

            ' With nothing added and nothing cleared, the method returns early: no undo entry is
            ' recorded and no renumbering is done.
            If OtherAudioFiles.Count > 0 Or bClearPlayList Then
                Dim NewPlaylist = PlayListFilepath.ToList
                UndoRedo.AddItem(New UndoRedoItemDefine(UndoRedoItemDefine.EdittypeDefine.Add,
                                            OldPlaylist, NewPlaylist))
            Else
                Return
            End If
        End If

        ' Also reached when paths is Nothing, so the numbers are rewritten even when nothing was
        ' dropped.
        RecalcListViewTrackNo()
        Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Removes one row by position and renumbers what is left.
    ''' </summary>
    Public Sub RemovePlayListitem(index As Integer)
        ListView.Items.RemoveAt(index)
        RecalcListViewTrackNo()
    End Sub

    ''' <summary>
    ''' Empties the rows and the encoded list together so the two stay the same length, then shows
    ''' the drag-and-drop help label.
    ''' </summary>
    Public Sub ClearPlaylist()
        ListView.Items.Clear()
        PlayListFilepath.Clear()
        ShowLableDragDripHelp()
    End Sub
    Private Sub ItemDelete()
        ' Runs from the last selected row to the first, because removing a row shrinks
        ' SelectedItems; going downward keeps each position i still inside the collection.
        For i As Integer = ListView.SelectedItems.Count - 1 To 0 Step -1
            Dim index As Integer = ListView.SelectedItems(i).Index
            RemovePlayListitem(index)
        Next
        RecalcListViewTrackNo()

    End Sub

    ''' <summary>
    ''' Selects every row; ListView_KeyDown calls it for Ctrl+A.
    ''' </summary>
    Private Sub ItemSelectAll()
        For i As Integer = 0 To ListView.Items.Count - 1
            ListView.Items(i).Selected = True
        Next
    End Sub

    ''' <summary>
    ''' Copies the text of each sub-item, track number included, so that a new ListViewItem can be
    ''' built with the same columns.
    ''' </summary>
    Private Function ConvListViewItemToStringArray(item As ListViewItem) As String()
        Dim str(0 To item.SubItems.Count - 1) As String
        For i As Integer = 0 To item.SubItems.Count - 1
            str(i) = item.SubItems(i).Text
        Next
        Return str
    End Function

    ''' <summary>
    ''' Swaps two rows by putting new items built from each row's text into the other's position.
    ''' The new items carry no selection, so callers select them again.
    ''' </summary>
    Private Sub ItemSwap(x As Integer, y As Integer)
        Dim ListViewItem1 As New ListViewItem(ConvListViewItemToStringArray(ListView.Items(x)))
        Dim ListViewItem2 As New ListViewItem(ConvListViewItemToStringArray(ListView.Items(y)))

        ListView.Items(y) = ListViewItem1
        ListView.Items(x) = ListViewItem2
    End Sub

    ''' <summary>
    ''' Moves each selected row up by one. Example: rows 2 and 3 selected; swap 2 with 1, then 3
    ''' with 2, so the block ends at rows 1 and 2.
    ''' </summary>
    Private Sub ItemUp()
        If ListView.SelectedItems.Count = 0 Then
            Return
        End If
        For i As Integer = 0 To ListView.SelectedIndices.Count - 1
            Dim index As Integer = ListView.SelectedIndices(i)
            '1st item doesn't change index
            If index = 0 Then Exit Sub
            ItemSwap(index, index - 1)
            ' Selecting the moved row puts it back in SelectedIndices, so the later positions in
            ' the loop still point at the rows waiting to move.
            ListView.Items(index - 1).Selected = True
        Next
        RecalcListViewTrackNo()

    End Sub

    ''' <summary>
    ''' Works like ItemUp from the other end: the loop goes from the last selected index back to the
    ''' first so that a lower row never swaps into a row that has not moved yet.
    ''' </summary>
    Private Sub ItemDown()
        If ListView.SelectedItems.Count = 0 Then
            Return
        End If
        '마우스로 선택한 順으로 아이템 리스트에 담는다
        'Down을 할당했을 경우 아이템순서대로 정리해준다.
        For i As Integer = ListView.SelectedIndices.Count - 1 To 0 Step -1
            Dim index As Integer = ListView.SelectedIndices(i)
            'Last item doesn't change index
            If index = ListView.Items.Count - 1 Then Exit Sub
            ItemSwap(index, index + 1)
            ListView.Items(index + 1).Selected = True
        Next
        RecalcListViewTrackNo()
    End Sub


    Private Sub ListView_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles ListView.KeyDown

        Select Case e.KeyCode
            Case Keys.Delete
                ' The Delete key goes through ItemDeletebyHumanAction, the same path the popup
                ' Delete item uses.
                ItemDeletebyHumanAction()
            Case Keys.A
                ' Only Ctrl with no other modifier selects all; Ctrl+Shift+A does not match
                ' Keys.Control.
                If e.Modifiers = Keys.Control Then
                    ItemSelectAll()
                End If
        End Select
    End Sub

    Private Sub ListView_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles ListView.SelectedIndexChanged
        ' With one row or none, or nothing selected, neither move button can do anything, so both
        ' are turned off.
        If ListView.Items.Count <= 1 Or ListView.SelectedItems.Count = 0 Then
            cmdItemUp.Enabled = False
            cmdItemDown.Enabled = False
        Else
            ' Up is allowed unless the first entry in SelectedIndices is row 0, which is the same
            ' test ItemUp uses to stop.
            Dim index As Integer = ListView.SelectedIndices(0)
            '1st item doesn't change index
            If index = 0 Then
                cmdItemUp.Enabled = False
            Else
                cmdItemUp.Enabled = True
            End If

            '마우스로 선택한 順으로 아이템 리스트에 담는다
            index = ListView.SelectedIndices(ListView.SelectedIndices.Count - 1)
            If index = ListView.Items.Count - 1 Then
                cmdItemDown.Enabled = False
            Else
                cmdItemDown.Enabled = True
            End If
        End If
    End Sub

    Private Sub cmdItemUp_Click(sender As Object, e As EventArgs) Handles cmdItemUp.Click
        ' The copies before and after the move become a MoveUp undo entry; focus goes back to the
        ' list so keyboard keys keep reaching it.
        Dim OldPlayList = PlayListFilepath.ToList
        ItemUp()
        Dim NewPlaylist = PlayListFilepath.ToList
        UndoRedo.AddItem(New UndoRedoItemDefine(UndoRedoItemDefine.EdittypeDefine.MoveUp,
                                        OldPlayList, NewPlaylist))
        ListView.Focus()
    End Sub
    Private Sub cmdItemDown_Click(sender As Object, e As EventArgs) Handles cmdItemDown.Click
        ' Same as cmdItemUp_Click, with a MoveDown undo entry.
        Dim OldPlayList = PlayListFilepath.ToList
        ItemDown()
        Dim NewPlaylist = PlayListFilepath.ToList
        UndoRedo.AddItem(New UndoRedoItemDefine(UndoRedoItemDefine.EdittypeDefine.MoveDown,
                                        OldPlayList, NewPlaylist))
        ListView.Focus()
    End Sub

    Private Sub ListView_MouseDown(sender As Object, e As MouseEventArgs) Handles ListView.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Right Then
            ' The popup opens at the click point in ListView coordinates, so it appears where the
            ' right click was made.
            PlaylistPopUp.Show(ListView, New Point(e.X, e.Y))
        End If
    End Sub

    Private Sub ButtonDeviceReset_Click(sender As Object, e As EventArgs) Handles ButtonResetAudioDevice.Click

        'wasapi, directsound시스템은 사운드 장치를 닫아야만 한다.
        If pDevice IsNot Nothing Then
            ' Closing and then opening again makes the master volume control attach to the current
            ' output device.
            CloseMasterVolume()
            InitMasterVolume()
        End If

        If AudioPlayer IsNot Nothing Then
            'Drive apply
            StopAudio()
            ' The player is stopped and closed and then set to Nothing; this handler does not
            ' create a new one.
            AudioPlayer.Closing()

            AudioPlayer = Nothing

            If networkPlayer IsNot Nothing Then
                ' networkPlayer is locked while its player reference is set to Nothing so that its
                ' packet task cannot use the closed player in between.
                SyncLock networkPlayer
                    'need lock whole byte packetTask while SetAudioPlayer
                    networkPlayer.SetAudioPlayer(AudioPlayer)
                End SyncLock

            End If

        End If
        ' The note label is set whether or not there was a device or player to reset.
        LabelNote1.Text = "Sound output: Reset OK"
    End Sub

#End Region


#Region "Open, Save File"

    ''' <summary>
    ''' Writes PlayListFilepath as XML using a serializer built for its own runtime type; any
    ''' exception, such as a bad path, makes it return False.
    ''' </summary>
    Public Function SavePlayList(Filepath As String) As Boolean

        Try
            Using objStreamWriter As New IO.StreamWriter(Filepath)
                Dim x As New Xml.Serialization.XmlSerializer(PlayListFilepath.GetType)
                x.Serialize(objStreamWriter, PlayListFilepath)
            End Using
        Catch e As Exception
            Debug.WriteLine(e.Message)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Reads a list saved by SavePlayList. It returns Nothing when the file is missing or
    ''' deserialization throws, so callers must test for Nothing before using it.
    ''' </summary>
    Public Function OpenPlayList(Filepath As String) As List(Of String)

        Dim objStreamReader As IO.StreamReader = Nothing

        Try
            If Not IO.File.Exists(Filepath) Then
                Return Nothing
            End If
            objStreamReader = New IO.StreamReader(Filepath)

            ' xml Serialize
            Dim x As New Xml.Serialization.XmlSerializer(PlayListFilepath.GetType)
            Dim templist As New List(Of String)
            templist = x.Deserialize(objStreamReader)
            objStreamReader.Close()
            Return templist

        Catch ex As Exception
            Return Nothing
        Finally
            If objStreamReader IsNot Nothing Then objStreamReader.Close()
        End Try

    End Function
    ''' <summary>
    ''' Each entry is either a plain path or an encoded string, and Decode gives back its path,
    ''' start time and duration.
    ''' </summary>
    Private Sub AddPlayListWithFileList(FileList As List(Of String))

        For i As Integer = 0 To FileList.Count - 1

            'Voyager UI에서는 Max track은 12개이다. 그 개수를 넘어서면 중지
            'List array처리 속도 문제로 如此높은 수치를 넣었음
            If ListView.Items.Count >= MaxTrackCount Then
                Continue For
            End If

            ' After decoding, FilePath is compared on disk; a folder is skipped, and a path that
            ' is neither file nor folder jumps to PartialFormatSkip, so no row is added.
            Dim TrackInfo As PlaylistFormatter.TrackInfo_Type = PlaylistFormatter.Decode(FileList(i))

            Dim FilePath As String = TrackInfo.Filepath


            If Not IO.File.Exists(FilePath) Then
                If IO.Directory.Exists(FilePath) Then
                    'break는 하나의 Loop(for..Next, do while ... End While etc) 종료
                    '하나의 function을 종료하려면 return 함수를 사용하면 된다.
                    Continue For

                Else
                    'Partial file format은 local music file이 아님, url이므로
                    ' local music에 대한 존재/존재X 체크를  하는 이 안의 블럭은 패스
                    GoTo PartialFormatSkip
                End If
            End If

            ' Any exception in this block, such as a stream that is not stereo or an extension
            ' with no case, is only printed; that file is skipped and the loop continues.
            Try
                Dim fi As New IO.FileInfo(FilePath)

                'Partial file format(like *.cue or *.tta)를 제외하고는 null 외에 다른 값이 대입된다
                Dim titleName As String = GetTrackTitleName(fi)
                ' The extension is compared in upper case so that ".wav" and ".WAV" fall into the
                ' same case.
                Dim Filetype As String = GetFileExtension(fi.Name).ToUpperInvariant
                Dim Duration As Double
                Dim SampleRate As Integer
                Dim BitPerSample As Integer
                ' AddPlayListWithFileList함수로 돌입하기 전에 파일 확장자 별로 정렬 시킴..
                ' 그래서 확장자 별로 Select case문 사용 가능함
                Select Case Filetype
                    Case "WAV"

                        With WaveHeader

                            ' Header format read from File 
                            Call .ReadHeaderFormat(fi.FullName)

                            ' Every format case below throws for anything other than two channels,
                            ' so only stereo tracks get into the list.
                            If .Channels <> 2 Then
                                Throw New NotSupportedException("Only stereo channel format support")
                            End If

                            Duration = .Duration
                            SampleRate = .SampleRate
                            BitPerSample = .BitDepth

                        End With

                    Case "FLAC"


                        With FlacHeader
                            .ReadMetadata(fi.FullName)
                            If .Channels <> 2 Then
                                Throw New NotSupportedException("Only stereo channel format support")
                            End If

                            Duration = .Duration
                            SampleRate = .SampleRate
                            BitPerSample = .BitsPerSample

                        End With

                    Case "APE"
                        ' APE file format is No tag for Duration, sample rate, BitPerSample
                        ' Read Duration, sample rate, BitsPerSmaple from bass.net 
                        Using pStream As New BassStream(fi.FullName, TrackInfo.StartTime, TrackInfo.Duration)
                            If pStream.Format.Channels <> 2 Then
                                Throw New NotSupportedException("Only stereo channel format support")
                            End If

                            Duration = pStream.Duration
                            SampleRate = pStream.Format.SamplesPerSec
                            BitPerSample = pStream.Format.BitsPerSample

                        End Using

                    Case "DSF", "DFF"

                        With Me.DSDHeader
                            .ReadHeader(fi.FullName)
                            If .m_Format.ChannelNum <> 2 Then
                                Throw New NotSupportedException("Only stereo channel format support")
                            End If

                            Duration = .Duration
                            ' Original DSD file sample rate 2.8224 Mhz, 24bitPerSample
                            ' Playlist에 Sample rate를 88,200hz로 표시
                            SampleRate = ((.m_Format.SamplesPerSec) / (2822400.0)) * 88200

                            ' Playlist에 Container를 24bit로 표시
                            ' DSF=8bitPersample, DFF=1bitPerSample   
                            ' 이 수치를 Playlist에 표시를 하면 dsf파일은 24로 dff는 0이 되므로
                            ' 일괄적으로 24로 변환해서 처리 한다
                            BitPerSample = 24

                        End With

                    Case "DSD_TEST"
                        ' A DSD64 test pattern, played as DoP and listed like a DSF file.
                        Duration = GetDurationFromAudioFile(fi.FullName)
                        SampleRate = 88200
                        BitPerSample = 24

                    Case "MP3", "AAC", "M4A"

                        Using pStream As New BassStream(fi.FullName, TrackInfo.StartTime, TrackInfo.Duration)

                            If pStream.Format.Channels <> 2 Then
                                Throw New NotSupportedException("Only stereo channel format support")
                            End If
                            Duration = pStream.Duration
                            SampleRate = pStream.Format.SamplesPerSec
                            BitPerSample = pStream.Format.BitsPerSample

                        End Using

                    Case "CUE"      'Cue Sheet
                        'Purpose of Que parsing is find out the filepath and musicTitle for Talviren Playlist++ 
                        'others(Duration, samplerate, bit per sample) is system's default values  
                        Dim CueSheet As New CueSheetParser(fi.FullName)

                        If String.IsNullOrEmpty(GetQueSheetAudioFilename(fi.FullName)) Then
                            Debug.Print("Cue Sheet에 대응하는 오디오 파일을 찾을 수 없습니다: " & fi.FullName)
                            Continue For
                        End If

                        ' From here on FilePath and Filetype describe the audio file the sheet
                        ' names, not the .cue file.
                        FilePath = GetQueSheetAudioFilename(fi.FullName)
                        Filetype = GetFileExtension(FilePath).ToUpperInvariant

                        '한곡 파트의 시작 위치, 마지막 위치
                        Dim cueSheetGetAudioDuration = GetDurationFromAudioFile(FilePath)
                        Dim TalvirenCueSheet = CueSheet.GetTalvirenCueSheetResult(cueSheetGetAudioDuration)
                        'talviren cue sheet format 으로 수정

                        SampleRate = 44100
                        BitPerSample = 16

                        ' TalvirenCueSheet is indexed with the Tracks count of the parsed sheet, so
                        ' both are expected to hold one entry per track.
                        Dim titles_count = CueSheet.Tracks.Count
                        'CueSheet does not count CDText description
                        For pIndex As Integer = 0 To titles_count - 1
                            titleName = TalvirenCueSheet(pIndex).Title
                            Duration = TalvirenCueSheet(pIndex).Duration
                            Debug.Print(TalvirenCueSheet(pIndex).Duration)
                            '비트레이트
                            'add 7/3/2018 --------------------------------------------------
                            Dim BytesPerSecond As Long = 176400
                            ' 176,400 bytes per second is 44,100 samples × 2 channels × 2 bytes,
                            ' matching the 44,100 Hz and 16-bit values set above. Example: a start
                            ' time of 60 s gives StartByte 10,584,000.
                            Dim StartByte As Long = (TalvirenCueSheet(pIndex).StartTime * BytesPerSecond)
                            Dim LastByte As Long = (TalvirenCueSheet(pIndex).LastTime * BytesPerSecond)
                            Dim DurationBytes As Long = (TalvirenCueSheet(pIndex).Duration * BytesPerSecond)
                            Dim NextStartByte As Long
                            ' The last track has no following start, so NextStartByte stays 0 for it.
                            If pIndex + 1 <= CueSheet.Tracks.Count - 1 Then
                                NextStartByte = TalvirenCueSheet(pIndex + 1).StartTime * BytesPerSecond
                            End If
                            ' Example: start at 60 s, duration 239 s, next start at 300 s;
                            ' 52,920,000 − (10,584,000 + 42,159,600) = 176,400 bytes, which is one
                            ' second between tracks.
                            Dim GapBytes As Long = NextStartByte - (StartByte + DurationBytes)
                            ' add 7/3/2018 --------------------------------------------------------

                            Debug.Print(String.Format("Track No:{0},  {1}  {2}  {3}", pIndex + 1, StartByte, DurationBytes, LastByte))

                            'BassEngin mixer라고 하는 로직은 사용하지 않고 있다. 
                            'Bmixer와 관련된 스트림ID는 선언부는 있는데 사용되지 않고 있다.
                            Dim str As String = PlaylistFormatter.Encode(New PlaylistFormatter.TrackInfo_Type(FilePath, titleName,
                                            TalvirenCueSheet(pIndex).StartTime,
                                            TalvirenCueSheet(pIndex).Duration, Filetype, fi.Length, SampleRate, BitPerSample))

                            AddListviewItem(str, Filetype, titleName, Duration, SampleRate, BitPerSample)
                            PlayListFilepath.Add(str)
                        Next
                        ' Skips the shared code below, which would add one more entry for the .cue
                        ' file.
                        Continue For

                    Case Else
                        Throw New NotSupportedException(String.Format("'{0}' file extension format not support", Filetype))

                End Select


                ' 파일타입에 따라
                If TrackInfo.isPartialFormat Then
                    ' playlist ++ extension format

                    titleName = TrackInfo.Title
                    Duration = TrackInfo.Duration
                    Dim str As String = PlaylistFormatter.Encode(New PlaylistFormatter.TrackInfo_Type(FilePath, titleName,
                                            TrackInfo.StartTime,
                                            TrackInfo.Duration, Filetype, fi.Length,
                        SampleRate, BitPerSample))

                    'Listdirect는  duration = 0
                    'Playlist ++ extension format정보는 duration = 을 읽는다 
                    AddListviewItem(FileList(i), Filetype, titleName, Duration, SampleRate, BitPerSample)
                    PlayListFilepath.Add(str)

                Else
                    ' Playlist++가 아닌 음원의 경우 music directry가 다를 수 있으므로
                    ' Music directory update를 해준다

                    Dim str As String = PlaylistFormatter.Encode(New PlaylistFormatter.TrackInfo_Type(FilePath, titleName, 0,
                                            Duration, Filetype, fi.Length, SampleRate, BitPerSample))

                    'Music directory는  duration 값을 안 읽는다
                    AddListviewItem(str, Filetype, titleName, Duration, SampleRate, BitPerSample)
                    PlayListFilepath.Add(str)
                End If

            Catch ex As Exception
                Debug.Print("ERROR: {0}", ex.Message)
            End Try

            Continue For
' The jump target for paths that are neither file nor folder; reaching it simply moves the loop
' on.
PartialFormatSkip:

        Next

        ' After the loop the list gets focus and is repainted, and the help label is updated now
        ' that rows may have been added.
        ListView.Focus()
        ListView.Refresh()
        ShowLableDragDripHelp()
        Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Replaces the playlist with nine entries that share one MP3 file: entry n starts at (n − 1) ×
    ''' 10 s and lasts 10 s, so Track3 covers 20 to 30 s.
    ''' </summary>
    Private Sub AddTestCueSheetMusics()

        PlayListFilepath.Clear()
        ListView.Items.Clear()

        Dim FilePath As String = "C:\Users\Public\Music\Sample Music\Kalimba.mp3"

        Dim titleName As String
        Dim Filetype As String = GetFileExtension(FilePath).ToUpperInvariant
        Const titles_count As Integer = 9

        'CueSheet does not count CDText description
        For pIndex As Integer = 1 To titles_count
            Dim SampleRate As Integer = 44100
            Dim BitPerSample As Integer = 16

            titleName = String.Format("Track{0}", pIndex)
            Dim str As String

            str = PlaylistFormatter.Encode(New PlaylistFormatter.TrackInfo_Type(FilePath, titleName,
                                            (pIndex - 1) * 10, 10, "MP3", 0, 44100, 16))
            AddListviewItem(str, Filetype, titleName, 10, SampleRate, BitPerSample)
            PlayListFilepath.Add(str)
        Next
        Return

    End Sub

    ''' <summary>
    ''' Builds one row in the fixed column order: track number, title, MM:SS, encoded path, seconds,
    ''' type, kHz, bits. Column 3 is what the Explorer menu decodes later.
    ''' </summary>
    Private Sub AddListviewItem(Filepath As String, fileExt As String, Title As String,
                                TimeSec As Double,
                                SampleRate As Integer, BitDepth As Integer)

        ' The new row's number is one more than the current row count, so appending keeps the
        ' numbers in order without renumbering.
        Dim trackNo As Integer = ListView.Items.Count + 1

        Dim totalDurationMMSS = CaclTrackMMSS(TimeSec)

        ' No row is added when CaclTrackMMSS returns an empty string.
        If totalDurationMMSS = "" Then
            Return
        End If


        ' Format "0#" pads to two digits, so 3 gives "03"; SampleRate / 1000 turns 44,100 into
        ' "44.1".
        Dim item As ListViewItem = New ListViewItem(New String() {Format(trackNo, "0#"),
                 Title, totalDurationMMSS,
                                          Filepath, TimeSec.ToString,
                                          fileExt, SampleRate / 1000, BitDepth})

        ListView.Items.Add(item)
    End Sub


    ''' <summary>
    ''' Returns the file name without its extension unless an AlbumnInfo.xml in the same folder
    ''' loads; then it returns "Artist/Album: track title".
    ''' </summary>
    Private Function GetTrackTitleName(ByRef fi As IO.FileInfo) As String
        'GetTrackTitleName function can calls for Music files, not network files
        'Title name
        Dim fiAlbumnInfo = New IO.FileInfo(IO.Path.Combine(fi.DirectoryName, "AlbumnInfo.xml"))

        Dim titleName As String = IO.Path.GetFileNameWithoutExtension(fi.Name)


        If Not fiAlbumnInfo.Exists Then

            Return titleName

        Else
            'AlbumnInfo.xml 파일이 존재하는 경우 (typically Playlist ++ usage)
            Dim albumInfoData As New AlbumnInfo.AlbumnInfo_Type

            If AlbumnInfo.Load(fiAlbumnInfo.FullName, albumInfoData, "") Then

                Try
                    Dim iTracknumber As Integer
                    'Track 9  ==> 9
                    iTracknumber = (titleName.Substring("Track".Length, 2))

                    Return String.Format("{0}/{1}: {2}",
                                      albumInfoData.Artist, albumInfoData.Title,
                                         albumInfoData.TrackTitle(iTracknumber))

                Catch ex As Exception
                    Return titleName
                End Try

            Else
                Return titleName
            End If

        End If

    End Function

    Private Sub ButtonClearPLaylist_Click(sender As Object, e As EventArgs) Handles ButtonClearPLaylist.Click

        ' Clearing happens only after a confirmation dialog whose text is read from the resource
        ' manager.
        If frmYesOrNo.ShowMessage(rm.GetString("frmMain.ConfirmToClearPlaylist"), "Confirm Clear", Me) =
        Windows.Forms.DialogResult.No Then
            Return
        End If

        ClearPlaylistbyHumanAction()

    End Sub

#End Region

#Region " Add  PlayList"

    Private Sub ButtonAddFiles_Click(sender As Object, e As EventArgs) Handles ButtonAddFiles.Click
        AddAudioFile()
    End Sub

    ''' <summary>
    ''' The popup's items follow the list's state: Clear All needs rows, Delete and View Folder need
    ''' a selection, and Add is turned off at MaxTrackCount.
    ''' </summary>
    Private Sub SetPlaylistPopUpMenuItemEnables()
        If ListView.Items.Count = 0 Then
            PlaylistClearAllToolStripMenuItem.Enabled = False

        Else
            PlaylistClearAllToolStripMenuItem.Enabled = True
        End If

        If ListView.SelectedItems.Count = 0 Then
            PlaylistDeleteToolStripMenuItem.Enabled = False
            PlaylistOpenFolderInWindowsExplorerToolStripMenuItem.Enabled = False
        Else
            PlaylistDeleteToolStripMenuItem.Enabled = True
            PlaylistOpenFolderInWindowsExplorerToolStripMenuItem.Enabled = True
        End If

        If ListView.Items.Count >= MaxTrackCount Then
            PlaylistAddToolStripMenuItem.Enabled = False
        Else
            PlaylistAddToolStripMenuItem.Enabled = True
        End If
    End Sub
    ''' <summary>
    ''' The states are set when the menu opens and set again on each paint, so they stay current
    ''' while the menu is shown.
    ''' </summary>
    Private Sub PlaylistPopUp_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles PlaylistPopUp.Opening
        createAddToMyPlaylistToolStripMenuItem()

        SetPlaylistPopUpMenuItemEnables()
    End Sub
    Private Sub PlaylistPopUP_Paint(sender As Object, e As PaintEventArgs) Handles PlaylistPopUp.Paint

        SetPlaylistPopUpMenuItemEnables()

    End Sub


    Private Sub createAddToMyPlaylistToolStripMenuItem()

    End Sub
    Private Sub PlaylistDeleteToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PlaylistDeleteToolStripMenuItem.Click
        ItemDeletebyHumanAction()

    End Sub

    Private Sub PlaylistClearAllToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PlaylistClearAllToolStripMenuItem.Click
        If frmYesOrNo.ShowMessage(rm.GetString("frmMain.ConfirmToClearPlaylist"), "Confirm Clear", Me) =
        Windows.Forms.DialogResult.No Then
            Return
        End If

        ClearPlaylistbyHumanAction()

    End Sub

    Private Sub AddToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PlaylistAddToolStripMenuItem.Click
        AddAudioFile()
    End Sub

    ''' <summary>
    ''' Lets the user pick several audio or cue files, adds them as one undo step, and remembers
    ''' their folder for the next time the dialog opens.
    ''' </summary>
    Private Sub AddAudioFile()
        Dim ofdAddWavFiles As New OpenFileDialog

        With ofdAddWavFiles
            .Title = "Select Audio Files"
            'Remember last folder
            .InitialDirectory = My.Settings.InitialAudioFileDirectory
            .Filter = "(WAV,FLAC,APE,DFF,DSF,MP3,AAC,M4A,CUE)|*.wav;*.flac;*.ape;*.dff;*.dsf;*.mp3;*.aac;*.m4a;*.cue"

            .FilterIndex = 1
            .RestoreDirectory = True
            .Multiselect = True
        End With

        Dim FirstFileName = ""
        ' A cancelled dialog leaves FirstFileName empty, so the method returns without adding
        ' anything or recording undo.
        If Windows.Forms.DialogResult.OK = ofdAddWavFiles.ShowDialog Then
            FirstFileName = ofdAddWavFiles.FileName
        End If

        If FirstFileName = "" Then
            ofdAddWavFiles.Dispose()
            Return
        End If

        Dim OldPlaylist = PlayListFilepath.ToList

        AddPlayListWithFileList(ofdAddWavFiles.FileNames.ToList)
        ofdAddWavFiles.Dispose()

        'Remember last folder
        My.Settings.InitialAudioFileDirectory = IO.Path.GetDirectoryName(FirstFileName)

        Dim NewPlaylist = PlayListFilepath.ToList
        UndoRedo.AddItem(New UndoRedoItemDefine(UndoRedoItemDefine.EdittypeDefine.Add,
                                        OldPlaylist, NewPlaylist))
        ' CreateContentDirectoryFromPlaylist is given the updated list after each add from the
        ' dialog.
        CreateContentDirectoryFromPlaylist(PlayListFilepath)
    End Sub
    Private Sub OpenFolderInWindowsExplorerToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PlaylistOpenFolderInWindowsExplorerToolStripMenuItem.Click
        If ListView.SelectedItems.Count = 0 Then
            Return
        End If

        ' Column 3 holds the encoded entry, so it is decoded to get the real file path, and only
        ' the first selected row is used.
        Dim TrackInfo As PlaylistFormatter.TrackInfo_Type = PlaylistFormatter.Decode(ListView.SelectedItems(0).SubItems(3).Text)

        OpenWithDesktop(IO.Path.GetDirectoryName(TrackInfo.Filepath))

    End Sub

    ''' <summary>
    ''' The hidden DoP test menu: a DSD_TEST file holds only the byte that its DSD bits repeat, and
    ''' plays for 600 s.
    ''' </summary>
    Private Sub AddDSDTestFile(Pattern As Byte)
        ' The pattern shown in binary goes into the name: &H55 gives "DoP Test 01010101.DSD_TEST".
        Dim TestFilename As String = AppPath & "DoP Test " & Convert.ToString(Pattern, 2).PadLeft(8, "0"c) & ".DSD_TEST"
        IO.File.WriteAllBytes(TestFilename, {Pattern})
        ' Passing it through DragDropPaths records an undo step, and its extension sends it to the
        ' DSD_TEST case in AddPlayListWithFileList.
        DragDropPaths({TestFilename}, False)
    End Sub

    Private Sub Pattern01010101ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles Pattern01010101ToolStripMenuItem.Click
        AddDSDTestFile(&H55)
    End Sub

    Private Sub Pattern00110011ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles Pattern00110011ToolStripMenuItem.Click
        AddDSDTestFile(&H33)
    End Sub

    Private Sub Pattern00001111ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles Pattern00001111ToolStripMenuItem.Click
        AddDSDTestFile(&HF)
    End Sub

#End Region

#Region "Manage Control object"


    Private Sub LinkLabel1_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Dim URL As String = "http://www.vendor.example"
        OpenWithDesktop(URL)
    End Sub

    Private Sub ListView_Resize(sender As Object, e As EventArgs) Handles ListView.Resize
        With ListView
            If ListView.Columns.Count < 3 Then Return
            ' The percentages add up to 96% of the width. Columns 3 and 4 get zero width, so the
            ' encoded entry and the seconds stay hidden.
            .Columns(0).Width = .Width * 0.08       'Track, x%
            .Columns(1).Width = .Width * 0.56
            .Columns(2).Width = .Width * 0.1        'Time, x%
            .Columns(3).Width = .Width * 0          'Index, 0
            .Columns(4).Width = .Width * 0          'Filepath, 0
            .Columns(5).Width = .Width * 0.1        'FileType 5
            .Columns(6).Width = .Width * 0.06        'Kbps 5
            .Columns(7).Width = .Width * 0.06        'bitspersample 5
        End With

    End Sub

    ''' <summary>
    ''' Sets the captions of the menus, buttons and the note label from the resource manager rm, so
    ''' the text follows the current language.
    ''' </summary>
    Private Sub SetMultilingualCaption()
        Me.SetupToolStripMenuItem.Text = rm.GetString("frmMain.Setup")

        LabelNote1.Text = rm.GetString("Common.NoteWASAPIOnly")
        ButtonResetAudioDevice.Text = rm.GetString("Common.ResetAudioDevice")

        PlaylistToolStripMenuItem.Text = rm.GetString("Common.Playlist")
        NewPlaylistToolStripMenuItem.Text = rm.GetString("Common.NewPlaylist")
        OpenPlaylistToolStripMenuItem.Text = rm.GetString("Common.OpenPlaylist")
        SavePlaylistToolStripMenuItem.Text = rm.GetString("Common.SavePlaylist")
        AddFilesToolStripMenuItem.Text = rm.GetString("Common.AddFiles")
        PlaylistOpenFolderInWindowsExplorerToolStripMenuItem.Text = rm.GetString("Common.ViewFolder")

        ButtonClearPLaylist.Text = rm.GetString("Common.ClearAll")
        PlaylistClearAllToolStripMenuItem.Text = rm.GetString("Common.ClearAll")
        PlaylistDeleteToolStripMenuItem.Text = rm.GetString("Common.Delete")
        PlaylistAddToolStripMenuItem.Text = rm.GetString("Common.Add")
        ButtonAddFiles.Text = rm.GetString("Common.AddFiles")

        InternetRadioToolStripMenuItem.Text = rm.GetString("Common.InternetRadio")

    End Sub

    Private Function CheckMusicCenterAlive() As Boolean
        ' Get a list of processes with the music center's name.
        Dim procList() As Process = Process.GetProcessesByName("JalreLia")

        ' Returns True as soon as one process with that name is found, and False when there is
        ' none.
        For Each proc As Process In procList
            Return True
        Next proc
        Return False

    End Function

    Public ReadOnly Property AppDataPath As String
        Get
            ' A trailing backslash is added so callers can append a file name directly.
            Return My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData & "\"
        End Get
    End Property


#End Region

End Class
