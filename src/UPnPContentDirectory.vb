' Builds an in-memory UPnP ContentDirectory of album and playlist containers, answers Browse
' requests from it, and resolves request URIs back to files on the server. New creates a
' ContentDirectory_type that holds only the root ("0") and the playlist container ("0/1").
' CreateMusicAlbumContainerAndItems adds the albums container ("0/0"), one container per album and
' that album's tracks. CreatePlaylistContainerAndItems rebuilds "0/1" on each call and bumps the
' update IDs that GetPlaylistContainerUpdateIDs reports. The path-to-GUID dictionary lasts across
' rebuilds, so a playlist file keeps its URI, and the Find methods map URIs back to the stored
' path, transcoding and CUE times.
Imports System.IO

Public Class UPnPContentDirectory
    ''' <summary>
    ''' UPnP class strings for the containers and for the album track items.
    ''' </summary>
    Const object_Container As String = "object.container"
    Const object_MusicTrack As String = "object.item.audioItem.musicTrack"

    ''' <summary>
    ''' These four constants form the first path segment after the server URI in the URIs built
    ''' here, so a request path can be told apart by its segment.
    ''' </summary>
    Public Const MusicTrack As String = "MusicTrack"
    Public Const AlbumArt As String = "AlbumArt"
    Public Const PlayList As String = "PlayList"
    Public Const PlayListAlbumArt As String = "PlsAlbumArt"  'To share Embedded Album Art of each Playlist.

    ''' <summary>
    ''' The single directory tree shared by all Create, Browse and lookup methods.
    ''' </summary>
    Public Content As ContentDirectory_type


    ''' <summary>
    ''' Maps a playlist track's full file path to its GUID. It is never reset, so a file keeps the
    ''' same URI across playlist rebuilds.
    ''' </summary>
    Private PlaylistFilePathGUIDDictionary As New System.Collections.Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Raised once per playlist rebuild and stored as the update ID of the playlist container and
    ''' each of its items.
    ''' </summary>
    Private PlaylistUpdateCounter As UInt32 = 0
    ''' <summary>
    ''' Replaced on each rebuild, so it only holds the IDs of the current playlist.
    ''' </summary>
    Private PlaylistContainerUpdateIDs = New System.Collections.Generic.Dictionary(Of String, UInt32)

    ''' <summary>
    ''' No slash is inserted after the server URI, so the result is the server URI followed by
    ''' "AlbumArt/&lt;CDID&gt;/Albumn.png".
    ''' </summary>
    Private Function GetAlbumArtURI(ServerLocationURI As Uri, AlbumInfo As AlbumnInfo.AlbumnInfo_Type)
        Return String.Format("{0}{1}/{2}/{3}", ServerLocationURI.ToString, AlbumArt, AlbumInfo.CDID, "Albumn.png")
    End Function

    ''' <summary>
    ''' Builds "&lt;server&gt;MusicTrack/&lt;CDID&gt;/TrackNN.&lt;ext&gt;". MP3, DSF, DFF, FLAC and
    ''' WAV keep their extension and NONE. Any other extension is announced as WAV and sets
    ''' ConvertToWAV, so track 3 in an unlisted format becomes "Track03.WAV".
    ''' </summary>
    Private Function GetAlbumMusicTrackURI(ServerLocationURI As Uri, AlbumInfo As AlbumnInfo.AlbumnInfo_Type, TrackNo As Integer, ByRef Transcoding As ContentDirectory_type.DirectoryStructure_type.Transcoding_type)
        Transcoding = ContentDirectory_type.DirectoryStructure_type.Transcoding_type.NONE
        Dim ext As String = mFileString.GetFileExtension(AlbumInfo.GetTrackFileName(TrackNo))
        Select Case ext.ToString
            Case "MP3"
                'pass
            Case "DSF"

            Case "DFF"

            Case "FLAC"

            Case "WAV"
                'pass
            Case Else
                Transcoding = ContentDirectory_type.DirectoryStructure_type.Transcoding_type.ConvertToWAV
                ext = "WAV"
        End Select
        Return String.Format("{0}{1}/{2}/{3}", ServerLocationURI.ToString, MusicTrack, AlbumInfo.CDID, "Track" & TrackNo.ToString("00") & "." & ext)
    End Function

    Public Sub CreateMusicAlbumContainerAndItems(ServerLocationURI As Uri)
        ' The albums container is added at each call, before its album entries.
        Dim MusicAlbumns_id As String = Content.Container_MusicAlbumns.id
        Content.Add(New ContentDirectory_type.DirectoryStructure_type(Content.Container_MusicAlbumns, Nothing, Nothing))

        ' AlbumID is the list index, so an album that is skipped leaves a gap in the container
        ' IDs, for example "0/0/0" and then "0/0/2".
        For AlbumID = 0 To AlbumnInfo.AlbumnInfoList.Count - 1
            With AlbumnInfo.AlbumnInfoList(AlbumID)
                Dim TrackExtractCount As Integer = 0
                For tID = 1 To .TrackCount
                    If .TrackbExtract(tID) Then TrackExtractCount += 1
                Next
                ' An album with no track flagged for extraction gets neither a container nor track
                ' items.
                If TrackExtractCount = 0 Then Continue For '' Dont have any track can be play.. Dont create Container

                ' This is passed on to every track item, so each track shows its album's art.
                Dim AlbumArtURI As String = GetAlbumArtURI(ServerLocationURI, AlbumnInfo.AlbumnInfoList(AlbumID))
                Dim AlbumContainer_id As String = MusicAlbumns_id & "/" & AlbumID.ToString
                Dim AlbumContainer_Title = .Artist & " - " & .Title
                Dim AlbumnContainer As New UPnPDIDL_Lite.ContainerItem(AlbumContainer_id, MusicAlbumns_id, AlbumContainer_Title, object_Container)
                AlbumnContainer.albumArtURI = AlbumArtURI
                Content.Add(New ContentDirectory_type.DirectoryStructure_type(AlbumnContainer, .CDID, .FolderName))

                CreateMusicTracksInfo(ServerLocationURI, AlbumArtURI, AlbumContainer_id, AlbumnInfo.AlbumnInfoList(AlbumID))
            End With
        Next

    End Sub


    ''' <summary>
    ''' Adds an item for each flagged track whose file exists. A missing file is skipped and uses no
    ''' ID, so if tracks 1 and 3 exist but track 2 does not, they become "&lt;ParentID&gt;/0I" and
    ''' "&lt;ParentID&gt;/1I".
    ''' </summary>
    Private Sub CreateMusicTracksInfo(ServerLocationURI As Uri, AlbumArtURI As String, ParentID As String, AlbumInfo As AlbumnInfo.AlbumnInfo_Type)
        Dim sampleRate As String, bitPerSample As String
        Dim ID As UInteger = 0
        With AlbumInfo
            For i = 1 To .TrackCount   'Start from 1 is TRACK01
                If .TrackbExtract(i) Then
                    Dim MusicTrackPath As String = IO.Path.Combine(.FolderName, .GetTrackFileName(i))
                    Dim info = New FileInfo(MusicTrackPath)
                    If info.Exists Then
                        ' With no high-quality format recorded, the track is taken as 16 bit at
                        ' 44100 Hz.
                        If String.IsNullOrEmpty(.HQAudioFormat) Then
                            sampleRate = "44100"
                            bitPerSample = "16"
                        Else
                            If .HQAudioFormat = "DSD64" Then
                                bitPerSample = "1"
                                ' DSD64 is a 1-bit stream at 64 times 44100, which is 2822400 Hz.
                                sampleRate = 64 * 44100
                            Else
                                ' Otherwise the bit depth comes from the text before "bit" and the
                                ' rate from the kHz figure between "bit" and "kHz". A kHz figure
                                ' of 96 gives 96000.
                                bitPerSample = mFileString.GetBeforeString(.HQAudioFormat, "bit")
                                sampleRate = Val(mFileString.GetStringBetweenTwoString(.HQAudioFormat, "bit", "kHz").Trim) * 1000
                            End If

                        End If
                        Dim StartTime As Double = 0
                        Dim DurationTime As Double = 0
                        ' For the MusicCenter format, start and duration stay 0. Otherwise the
                        ' track's start time and duration are kept for serving a section of a
                        ' file.
                        If Not .bMusicCenterFormat Then
                            StartTime = .TrackStartTime(i)
                            DurationTime = .TrackDuration(i)
                        End If

                        Dim MusicTrackURI As String, transcoding As ContentDirectory_type.DirectoryStructure_type.Transcoding_type
                        ' Transcoding comes back ByRef and is later stored with the entry, so a
                        ' request can tell whether to convert to WAV.
                        MusicTrackURI = GetAlbumMusicTrackURI(ServerLocationURI, AlbumInfo, i, transcoding)

                        Dim resourceinfo As New UPnPDIDL_Lite.ContainerItem.res_Class
                        With resourceinfo
                            .Value = MusicTrackURI
                            .size = info.Length
                            ' The last argument is the channel count, 2.
                            .SetValue(info.Length, bitPerSample, sampleRate, 2)
                            ' "0:" is put in front of the track time to form the hours field.
                            .duration = "0:" & AlbumInfo.TrackTime(i)
                            .protocolInfo = UPnPCommon.GetProtocolInfo(mFileString.GetFileExtension(MusicTrackURI))
                        End With

                        ' The trailing "I" marks a track item. GetBrowseResponse and
                        ' FindByMusicTrackURI look for that suffix.
                        Dim TrackContainer As New UPnPDIDL_Lite.ContainerItem(
                            ParentID & "/" & ID.ToString & "I", ParentID, .TrackTitle(i), AlbumArtURI, .Artist, .Title, "?", resourceinfo)
                        ID += 1

                        ' The stored path and CDID let a later lookup by URI find the file to
                        ' stream.
                        Content.Add(New ContentDirectory_type.DirectoryStructure_type(TrackContainer, .CDID, MusicTrackPath, transcoding, StartTime, DurationTime))
                    End If
                End If
            Next
        End With
    End Sub

    ''' <summary>
    ''' Rebuilds the playlist container from scratch: it resets the update-ID map, raises the
    ''' counter, and drops the old items before adding new ones.
    ''' </summary>
    Public Sub CreatePlaylistContainerAndItems(ServerLocationURI As Uri, PlayList As List(Of PlaylistFormatter.TrackInfo_Type))

        PlaylistContainerUpdateIDs = New System.Collections.Generic.Dictionary(Of String, UInt32)
        PlaylistUpdateCounter += 1
        Dim PlaylistContainer_id As String = Content.Container_Playlist.id
        PlaylistContainerUpdateIDs.add(PlaylistContainer_id, PlaylistUpdateCounter)
        ' Without this, old and new items would both sit under "0/1", because Add only appends.
        Content.RemoveChildren(PlaylistContainer_id)

        For i = 0 To PlayList.Count - 1
            With PlayList(i)
                Dim bCUE As Boolean = False

                ' Only a positive start time marks a CUE section. A track starting at 0 is served
                ' as its whole file.
                If .StartTime > 0 Then bCUE = True

                Dim sGUID As String = Nothing
                Dim MusicTrackURI As String, transcoding As ContentDirectory_type.DirectoryStructure_type.Transcoding_type
                ' sGUID comes back ByRef and is needed below to build the album art URI.
                MusicTrackURI = GetPlaylistTrackURI(ServerLocationURI, .Filepath, bCUE, .FileType, transcoding, .StartTime, .Duration, sGUID)

                Dim AlbumArtURI As String = Nothing
                ' Looks for a cover image in the track's own folder, testing the file names in a
                ' fixed order.
                Dim AlbumArtPath As String = GetPlaylistAlbumPathIfExist(New FileInfo(.Filepath).DirectoryName)
                If AlbumArtPath IsNot Nothing Then
                    Dim AlbumArt As New FileInfo(AlbumArtPath)
                    ' The URI uses the file's GUID and the image's file name, so
                    ' FindByPlaylistAlbumArtURI can lead back to this entry and its folder.
                    AlbumArtURI = String.Format("{0}{1}/{2}/{3}", ServerLocationURI.ToString, PlayListAlbumArt, sGUID, AlbumArt.Name)
                    Debug.Print(AlbumArtURI)
                    Debug.Print(MusicTrackURI)
                End If

                Dim resourceinfo As New UPnPDIDL_Lite.ContainerItem.res_Class
                resourceinfo.Value = MusicTrackURI
                ' Size and type are those of the stream, so a track converted to WAV is announced as WAV.
                Dim StreamExt As String = mFileString.GetFileExtension(mFileString.GetBeforeString(MusicTrackURI, "?"))
                ' MP3, DSF and DFF are announced with the size of the source file.
                Select Case StreamExt.ToUpper
                    Case "MP3"
                        resourceinfo.size = .Filesize
                        resourceinfo.SetValue(resourceinfo.size, .BitPerSample, .SampleRate, 2)
                        resourceinfo.duration = UPnPCommon.GetHHMMSS(.Duration)

                    Case "DSF", "DFF"
                        resourceinfo.size = .Filesize
                        resourceinfo.SetValue(resourceinfo.size, .BitPerSample, .SampleRate, 2)
                        resourceinfo.duration = UPnPCommon.GetHHMMSS(.Duration)
                    Case Else
                        ' This estimates the size as 2-channel PCM plus a 44-byte WAV header, for
                        ' every stream except MP3, DSF and DFF served as they are. For 16 bit,
                        ' 44100 Hz and 180 s it gives 2 * 2 * 7938000 + 44 = 31752044 bytes.
                        resourceinfo.size = (.BitPerSample \ 8) * 2 * CLng(.SampleRate * .Duration) + 44
                        resourceinfo.SetValue(resourceinfo.size, .BitPerSample, .SampleRate, 2)
                        resourceinfo.duration = UPnPCommon.GetHHMMSS(.Duration)
                End Select
                resourceinfo.protocolInfo = UPnPCommon.GetProtocolInfo(StreamExt)

                ' Playlist item IDs are 1-based, "0/1/1I" for the first track, so they follow the
                ' playlist order.
                Dim TrackContainer As New UPnPDIDL_Lite.ContainerItem(
                    PlaylistContainer_id & "/" & (i + 1).ToString & "I", PlaylistContainer_id, .Title, AlbumArtURI, .Artist, "?", "?", resourceinfo)


                Content.Add(New ContentDirectory_type.DirectoryStructure_type(TrackContainer, Nothing, .Filepath, transcoding, .StartTime, .Duration))

                ' Each item gets the same counter value as the container for this rebuild.
                PlaylistContainerUpdateIDs.add(TrackContainer.id, PlaylistUpdateCounter)
            End With
        Next

    End Sub

    ''' <summary>
    ''' Returns Nothing when the folder has no matching image, and otherwise the image resized by
    ''' the loader.
    ''' </summary>
    Public Shared Function GetPlaylistAlbumImageIfExist(folderpath As String, PictureSize As Size) As Image
        Dim ImageCodec As New XMLImageLoadAndResize_SUB
        Dim AlbumArtPath As String = GetPlaylistAlbumPathIfExist(folderpath)
        If AlbumArtPath Is Nothing Then Return Nothing
        Return ImageCodec.LoadImageWithAspectRatio(AlbumArtPath, PictureSize)
    End Function

    ''' <summary>
    ''' Returns the first of these names that exists in the folder, so "Albumn.png" is preferred
    ''' over "Folder.*", "Cover.*" and "Front.*". An exception while checking paths gives Nothing.
    ''' </summary>
    Public Shared Function GetPlaylistAlbumPathIfExist(folderpath As String) As String
        Dim ImageFilename As String() = {"Albumn.png", "Folder.gif", "Folder.png", "Folder.jpg", "Cover.jpg", "Cover.png", "Front.png", "Front.jpg"}
        Dim ImageCodec As New XMLImageLoadAndResize_SUB
        Try
            For i = 0 To ImageFilename.Count - 1
                Dim ImagePath As String = IO.Path.Combine(folderpath, ImageFilename(i))
                If File.Exists(ImagePath) Then
                    Return ImagePath
                End If
            Next
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds
    ''' "&lt;server&gt;PlayList/&lt;GUID&gt;.&lt;ext&gt;?Trans=..&amp;StartTime=..&amp;DurationTime=..".
    ''' CUE sections always become WAV with ConvertToWAV, and other files follow the same extension
    ''' rules as album tracks. Sections of one file share its GUID and differ only by the query
    ''' string.
    ''' </summary>
    Private Function GetPlaylistTrackURI(ServerLocationURI As Uri, fullFilePath As String, bCUE As Boolean, fileExt As String, ByRef Transcoding As ContentDirectory_type.DirectoryStructure_type.Transcoding_type, CUEStartTime As Double, CUEDurationTime As Double, ByRef sGUID As String) As String
        Transcoding = ContentDirectory_type.DirectoryStructure_type.Transcoding_type.NONE
        Dim querryString As String

        If bCUE Then
            fileExt = "WAV"
            Transcoding = ContentDirectory_type.DirectoryStructure_type.Transcoding_type.ConvertToWAV
        Else
            Select Case fileExt.ToUpper
                Case "MP3"
                    'pass
                Case "DSF"

                Case "DFF"

                Case "FLAC"

                Case "WAV"
                    'pass
                Case Else
                    Transcoding = ContentDirectory_type.DirectoryStructure_type.Transcoding_type.ConvertToWAV
                    fileExt = "WAV"
            End Select
        End If
        sGUID = Nothing
        ' Once more than 2000 paths are held, 100 entries are removed, taken from the front of the
        ' key order, before a new lookup.
        If PlaylistFilePathGUIDDictionary.Count > 2000 Then
            For i = 0 To 99
                PlaylistFilePathGUIDDictionary.Remove(PlaylistFilePathGUIDDictionary.Keys(0))
            Next

        End If
        ' A known path reuses its GUID, so a rebuilt playlist and
        ' GetPlaylistTrackURIfromPlaylistItem produce the same URI for it.
        If PlaylistFilePathGUIDDictionary.ContainsKey(fullFilePath) Then
            sGUID = PlaylistFilePathGUIDDictionary(fullFilePath)
        Else
            sGUID = UPnPCommon.GetnewGuidString()
            PlaylistFilePathGUIDDictionary.add(fullFilePath, sGUID)
        End If
        Try
            ' If the duration cannot be converted to Integer, the query carries 9999 instead.
            Dim durationAsInteger As Integer = CUEDurationTime
        Catch ex As Exception
            CUEDurationTime = 9999
        End Try

        ' Times are rounded to whole numbers with CInt, so a start of 123.4 is sent as 123.
        querryString = String.Format("?Trans={0}&StartTime={1}&DurationTime={2}", Transcoding.ToString, CInt(CUEStartTime), CInt(CUEDurationTime))
        Return String.Format("{0}{1}/{2}", ServerLocationURI.ToString, PlayList, sGUID & "." & fileExt) & querryString
    End Function

    ''' <summary>
    ''' Returns the URI that CreatePlaylistContainerAndItems gives the same item, as long as its
    ''' path is still in the GUID dictionary.
    ''' </summary>
    Public Function GetPlaylistTrackURIfromPlaylistItem(ServerLocationURI As Uri, p As PlaylistFormatter.TrackInfo_Type) As String
        With p
            Dim bCUE As Boolean = False
            If .StartTime > 0 Then bCUE = True
            Dim Transcoding As ContentDirectory_type.DirectoryStructure_type.Transcoding_type
            Dim sGUID As String = Nothing
            Dim data As String = GetPlaylistTrackURI(ServerLocationURI, .Filepath, bCUE, .FileType, Transcoding, .StartTime, .Duration, sGUID)
            Debug.Print(data)
            Return data
        End With
    End Function

    ''' <summary>
    ''' Returns Nothing and sets ErrorMessage to "701 No such Object" when the ID is unknown.
    ''' BrowseMetadata returns the object itself, and any other flag returns a page of its direct
    ''' children.
    ''' </summary>
    Public Function GetBrowseResponse(BrowseRequest As UPnPContentDirectoryActions.Browse, ByRef ErrorMessage As String) As UPnPContentDirectoryActions.BrowseResponse
        Dim Response As New UPnPContentDirectoryActions.BrowseResponse

        Dim onlyreturnACertianTrackID As Boolean = False
        If BrowseRequest.ObjectID.ToUpper.EndsWith("i".ToUpper) Then onlyreturnACertianTrackID = True

        ' A requested count of 0 is treated as 10.
        If BrowseRequest.RequestedCount = 0 Then BrowseRequest.RequestedCount = 10
        Dim FindByID As UPnPDIDL_Lite.ContainerItem = Content.Find(BrowseRequest.ObjectID)
        If FindByID Is Nothing Then
            ErrorMessage = "701 No such Object"
            Return Nothing
        End If

        Select Case BrowseRequest.BrowseFlag
            Case UPnPContentDirectoryActions.BrowseFlag_enum.BrowseMetadata.ToString
                With Response
                    .TotalMatches = 1
                    .NumberReturned = 1
                    ' The update ID is always reported as 0 here. Playlist changes are reported
                    ' through GetPlaylistContainerUpdateIDs.
                    .UpdateID = 0
                    Dim didl As New UPnPDIDL_Lite : didl.Add(FindByID)
                    .Result = didl.Serialize
                End With
                Return Response

            Case Else '"BrowseDirectChildren"
                Dim didl As New UPnPDIDL_Lite

                Dim children As List(Of UPnPDIDL_Lite.ContainerItem), TotalMatchesOutput As UInt32 = 0
                ' TotalMatchesOutput starts at 0 because GetChildren adds to it rather than
                ' setting it.
                children = Content.GetChildren(BrowseRequest.ObjectID, BrowseRequest.StartingIndex, BrowseRequest.RequestedCount, TotalMatchesOutput)
                With Response
                    .TotalMatches = TotalMatchesOutput
                    .NumberReturned = children.Count
                    .UpdateID = 0
                    For i = 0 To children.Count - 1
                        didl.Add(children(i))
                    Next
                    Response.Result = didl.Serialize
                End With
                Return Response
        End Select
    End Function
    ''' <summary>
    ''' Joins the current map as comma-separated ID and value pairs. After the second rebuild of a
    ''' one-track playlist this gives "0/1,2,0/1/1I,2".
    ''' </summary>
    Public Function GetPlaylistContainerUpdateIDs() As String
        Dim count As UInt32 = 0
        Dim s As String = ""
        For Each value In PlaylistContainerUpdateIDs
            If count >= 1 Then s &= ","
            s &= value.Key.ToString & "," & value.Value.ToString
            count += 1
        Next
        Return s
    End Function



    Public Sub New()
        Content = New ContentDirectory_type
    End Sub

    ''' <summary>
    ''' Keeps every object in one flat list. The tree exists only in the IDs, where "/" separates
    ''' levels, and parent, child and lookup queries are linear scans.
    ''' </summary>
    Public Class ContentDirectory_type
        Private Container_Root As UPnPDIDL_Lite.ContainerItem
        Public Container_MusicAlbumns As UPnPDIDL_Lite.ContainerItem
        Public Container_Playlist As UPnPDIDL_Lite.ContainerItem

        Private List As List(Of DirectoryStructure_type)

        Public Class DirectoryStructure_type
            ''' <summary>
            ''' The number of "/" in the ID, as computed by GetLevel.
            ''' </summary>
            Public TreeLevel As Integer
            Public Container As UPnPDIDL_Lite.ContainerItem
            Public CDID As String

            'For Playlist
            Public Enum Transcoding_type
                NONE = 0
                ConvertToWAV = 1
            End Enum
            ''' <summary>
            ''' Tells the streaming side whether to send the file as it is or convert it to WAV.
            ''' </summary>
            Public Transcoding As Transcoding_type
            ''' <summary>
            ''' The file to stream for a track, or the album folder for an album container.
            ''' </summary>
            Public FullPathAtSever As String

            ''' <summary>
            ''' In seconds. Both stay 0 unless a CUE section or a non-MusicCenter track sets them.
            ''' </summary>
            Public StartTime As Double
            Public DurationTime As Double

            Public ReadOnly Property ObjectID As String
                Get
                    Return Container.id
                End Get
            End Property

            ''' <summary>
            ''' Used for containers, with no transcoding and no start or duration.
            ''' </summary>
            Public Sub New(_Container As UPnPDIDL_Lite.ContainerItem, _CDID As String, ServerPath As String)
                Me.Container = _Container
                TreeLevel = GetLevel(_Container.id)
                CDID = _CDID

                'Playlist
                FullPathAtSever = ServerPath
                Transcoding = Transcoding_type.NONE
            End Sub

            Public Sub New(_Container As UPnPDIDL_Lite.ContainerItem, _CDID As String, ServerPath As String, TransCode As Transcoding_type, CueStartTime As Double, CueDurationTime As Double)
                Me.Container = _Container
                TreeLevel = GetLevel(_Container.id)
                CDID = _CDID

                'Playlist
                FullPathAtSever = ServerPath
                Transcoding = TransCode
                StartTime = CueStartTime
                DurationTime = CueDurationTime
            End Sub
        End Class

        ''' <summary>
        ''' "0" gives 0, "0/0" gives 1, "0/0/3" gives 2 and "0/0/3/0I" gives 3.
        ''' </summary>
        Public Shared ReadOnly Property GetLevel(ID As String) As Integer
            Get
                Dim count As Integer = 0
                For i = 0 To ID.Count - 1
                    If ID(i) = "/" Then count += 1
                Next
                Return count
            End Get
        End Property

        Public Sub Add(item As DirectoryStructure_type)
            List.add(item)
        End Sub

        ''' <summary>
        ''' Drops the entries directly under ParentID, so that a container can be built again.
        ''' </summary>
        Public Sub RemoveChildren(ParentID As String)
            List.RemoveAll(Function(x) x.Container.parentID = ParentID)
        End Sub

        ''' <summary>
        ''' The match is exact on the full URI, query string included, and the first match wins.
        ''' </summary>
        Public Function FindByTrackURI(URI As String) As DirectoryStructure_type
            For i = 0 To List.Count - 1
                With List(i)
                    If .Container.res IsNot Nothing Then
                        If .Container.res.Value = URI Then
                            Return List(i)
                        End If
                    End If
                End With
            Next
            Return Nothing
        End Function

        Public Function Find(ObjectID As String) As UPnPDIDL_Lite.ContainerItem
            ' An empty ID is treated as the root "0". GetChildren does the same.
            If ObjectID = "" Then ObjectID = "0"

            For i = 0 To List.Count - 1
                If List(i).Container.id = ObjectID Then
                    Return List(i).Container
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Only entries with a resource are checked, which leaves out containers, and the first
        ''' entry with the same art URI is returned.
        ''' </summary>
        Public Function FindByPlaylistAlbumArtURI(URI As String) As DirectoryStructure_type
            For i = 0 To List.Count - 1
                With List(i)
                    If .Container.res IsNot Nothing Then 'Only Playlist Folder Item had res (Tracks URI)
                        If .Container.albumArtURI = URI Then
                            Return List(i)
                        End If
                    End If
                End With
            Next
            Return Nothing
        End Function

        Public Function FindByMusicTrackURI(URI As String) As UPnPDIDL_Lite.ContainerItem
            For i = 0 To List.Count - 1
                With List(i)
                    ' Only IDs ending in "I" (any case) are checked, and all such items are built
                    ' with a resource.
                    If List(i).ObjectID.ToUpper.EndsWith("i".ToUpper) Then
                        If .Container.res.Value = URI Then
                            Return List(i).Container
                        End If
                    End If
                End With
            Next
            Return Nothing
        End Function


        Public Function GetChildren(ObjectID As String, StartIndex As UInteger, RequestedCount As UInteger, ByRef TotalMatches As UInteger) As List(Of UPnPDIDL_Lite.ContainerItem)
            If ObjectID = "" Then ObjectID = "0"
            Dim result As New List(Of UPnPDIDL_Lite.ContainerItem)
            ' Used with TreeLevel to keep grandchildren out, since they also start with the same
            ' prefix.
            Dim ParentLevel As Integer = GetLevel(ObjectID)

            Dim matchIndex As UInteger = 0
            Dim copiedCount As UInteger = 0
            For i = 0 To List.Count - 1
                ' Children are the entries exactly one level deeper whose ID starts with ObjectID and "/".
                ' TotalMatches counts all of them, but only matches from StartIndex on, up to
                ' RequestedCount, are returned. With 25 children, StartIndex 10 and RequestedCount
                ' 10 return items 10 to 19, with TotalMatches 25.
                If List(i).ObjectID.StartsWith(ObjectID & "/") And List(i).TreeLevel = ParentLevel + 1 Then
                    TotalMatches += 1
                    If matchIndex >= StartIndex And copiedCount < RequestedCount Then
                        result.Add(List(i).Container)
                        copiedCount += 1
                    End If
                    matchIndex += 1
                End If
            Next
            Return result
        End Function

        Public Sub New()

            ' The root's parent ID is empty. "0/0" and "0/1" point to it as their parent.
            Container_Root = New UPnPDIDL_Lite.ContainerItem("0", "", "Root", object_Container)
            Container_MusicAlbumns = New UPnPDIDL_Lite.ContainerItem("0/0", "0", "Music Albumns", object_Container)
            Container_Playlist = New UPnPDIDL_Lite.ContainerItem("0/1", "0", PlayList, object_Container)

            List = New List(Of DirectoryStructure_type)

            With List
                ' Only the root and the playlist container are listed at the start. The Create
                ' methods add everything else, the music albums container included.
                .add(New DirectoryStructure_type(Container_Root, Nothing, Nothing))
                .add(New DirectoryStructure_type(Container_Playlist, Nothing, Nothing))
            End With
        End Sub
    End Class

End Class
