Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' The music library: every folder under the music folders that holds an AlbumnInfo.xml is one
''' album. AlbumnInfo.xml is an AlbumnInfo_Type written by XmlSerializer. Its Track arrays are
''' indexed by track number, 1 to TrackCount (the files are Track01.FLAC, Track02.FLAC...), so they
''' hold TrackCount + 1 items and item 0 is not a track.
''' </summary>
Public Class AlbumnInfo
    Private Const AlbumnInfoFilename As String = "AlbumnInfo.xml"

    Public Shared AlbumnInfoList As New List(Of AlbumnInfo_Type)

    Public Class AlbumnInfo_Type
        Public CDID As String
        Public Artist As String
        Public Title As String
        ' "" for CD quality, otherwise "DSD64" or "24bit 96kHz" and the like.
        Public HQAudioFormat As String
        ' Music Center albums keep one file a track, so their start and length are not used.
        Public bMusicCenterFormat As Boolean
        Public TrackCount As Integer
        Public TrackTitle As String()
        Public TrackbExtract As Boolean()
        Public TrackStartTime As Double()
        Public TrackDuration As Double()
        ' "mm:ss"
        Public TrackTime As String()
        ' "FLAC", "WAV", "DSF"...
        Public TrackFileExtension As String()
        ' The folder the AlbumnInfo.xml was read from.
        <XmlIgnore> Public FolderName As String

        Public Function GetTrackFileName(TrackNo As Integer) As String
            Return "Track" & TrackNo.ToString("00") & "." & TrackFileExtension(TrackNo)
        End Function
    End Class

    Public Shared ReadOnly Property AlbumnCount As Integer
        Get
            Return AlbumnInfoList.Count
        End Get
    End Property

    ''' <summary>
    ''' Reads one AlbumnInfo.xml into Data. False when the file cannot be read or parsed. The
    ''' third argument is passed as "" and not used.
    ''' </summary>
    Public Shared Function Load(XmlPath As String, ByRef Data As AlbumnInfo_Type, Reserved As String) As Boolean
        Try
            Using fs As New FileStream(XmlPath, FileMode.Open, FileAccess.Read)
                Data = CType(New XmlSerializer(GetType(AlbumnInfo_Type)).Deserialize(fs), AlbumnInfo_Type)
            End Using
            Data.FolderName = Path.GetDirectoryName(Path.GetFullPath(XmlPath))
            Return True
        Catch ex As Exception
            Debug.Print("AlbumnInfo.Load: {0}", ex.Message)
            Return False
        End Try
    End Function

    Public Shared Function CompareByArtist(x As AlbumnInfo_Type, y As AlbumnInfo_Type) As Integer
        Return String.Compare(x.Artist, y.Artist, StringComparison.CurrentCultureIgnoreCase)
    End Function

    Public Sub Clear()
        AlbumnInfoList.Clear()
    End Sub

    ''' <summary>
    ''' True when the folder can be listed and a file can be written into it.
    ''' </summary>
    Public Function GetFolderAccessRight(FolderPath As String) As Boolean
        Try
            Directory.GetFileSystemEntries(FolderPath)
            Dim probe As String = Path.Combine(FolderPath, Guid.NewGuid().ToString("N") & ".tmp")
            File.WriteAllText(probe, "")
            File.Delete(probe)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds AlbumnInfoList from every AlbumnInfo.xml under the two folders (a blank secondary
    ''' folder is skipped), moving Progress along, and gives the number of albums read in
    ''' LoadedCount. The callers pass False, Nothing and True for the three Reserved arguments,
    ''' which are not used.
    ''' </summary>
    Public Sub MusicFolderScanRead(PrimaryMusicFolder As String, SecondaryMusicFolder As String, Progress As ProgressBar,
                                   Reserved1 As Boolean, Reserved2 As Object, ByRef LoadedCount As Integer, Reserved3 As Boolean)
        Dim xmlFiles As New List(Of String)
        For Each folder In {PrimaryMusicFolder, SecondaryMusicFolder}
            If String.IsNullOrWhiteSpace(folder) OrElse Not Directory.Exists(folder) Then Continue For
            xmlFiles.AddRange(Directory.GetFiles(folder, AlbumnInfoFilename, SearchOption.AllDirectories))
        Next

        AlbumnInfoList.Clear()
        Progress.Maximum = Math.Max(xmlFiles.Count, 1)
        For i = 0 To xmlFiles.Count - 1
            Dim data As New AlbumnInfo_Type
            If Load(xmlFiles(i), data, "") Then AlbumnInfoList.Add(data)
            Progress.Value = i + 1
        Next
        LoadedCount = AlbumnInfoList.Count
    End Sub
End Class

''' <summary>
''' Held by frmMain and frmUPnPMediaServer beside AlbumnInfo; nothing calls a member of it.
''' </summary>
Public Class AlbumnCacheManager
End Class
