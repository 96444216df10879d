''' <summary>
''' Playlist entries. A playlist line is either a bare file path or a "Playlist++ extension format"
''' entry, which carries the whole TrackInfo_Type (cue tracks keep their start and length). The
''' extension format looks like a URL, "PLAYLIST++?Filepath=...&amp;Title=...", with every value
''' escaped, so it holds no character that the XML .pls file would change.
''' </summary>
Public Module PlaylistFormatter
    Const ExtensionFormatPrefix As String = "PLAYLIST++?"

    Public Class TrackInfo_Type
        Public Filepath As String
        Public Title As String
        Public Artist As String
        Public StartTime As Double
        Public Duration As Double
        Public FileType As String
        Public Filesize As Long
        Public SampleRate As Integer
        Public BitPerSample As Integer
        ' True when the entry came in the Playlist++ extension format, False for a bare path.
        Public isPartialFormat As Boolean

        Public Sub New(Filepath As String, Title As String, StartTime As Double, Duration As Double, FileType As String, Filesize As Long, SampleRate As Integer, BitPerSample As Integer)
            Me.Filepath = Filepath
            Me.Title = Title
            Me.StartTime = StartTime
            Me.Duration = Duration
            Me.FileType = FileType
            Me.Filesize = Filesize
            Me.SampleRate = SampleRate
            Me.BitPerSample = BitPerSample
        End Sub
    End Class

    ''' <summary>
    ''' Named by "Imports JalreLia.PlaylistFormatter.UPnP" in frmMain.MenusServersAndStartup.vb. TrackInfo_Type and
    ''' Decode are reached there through the module itself.
    ''' </summary>
    Public Class UPnP
    End Class

    Public Function Encode(Track As TrackInfo_Type) As String
        Dim inv = Globalization.CultureInfo.InvariantCulture
        With Track
            Return ExtensionFormatPrefix &
                "Filepath=" & Uri.EscapeDataString(If(.Filepath, "")) &
                "&Title=" & Uri.EscapeDataString(If(.Title, "")) &
                "&Artist=" & Uri.EscapeDataString(If(.Artist, "")) &
                "&StartTime=" & .StartTime.ToString("R", inv) &
                "&Duration=" & .Duration.ToString("R", inv) &
                "&FileType=" & Uri.EscapeDataString(If(.FileType, "")) &
                "&Filesize=" & .Filesize.ToString(inv) &
                "&SampleRate=" & .SampleRate.ToString(inv) &
                "&BitPerSample=" & .BitPerSample.ToString(inv)
        End With
    End Function

    ''' <summary>
    ''' A bare path gives a track with only Filepath set and isPartialFormat False.
    ''' </summary>
    Public Function Decode(Entry As String) As TrackInfo_Type
        If Not Entry.StartsWith(ExtensionFormatPrefix, StringComparison.Ordinal) Then
            Return New TrackInfo_Type(Entry, Nothing, 0, 0, Nothing, 0, 0, 0)
        End If

        Dim inv = Globalization.CultureInfo.InvariantCulture
        Dim values As New Dictionary(Of String, String)
        For Each pair In Entry.Substring(ExtensionFormatPrefix.Length).Split("&"c)
            Dim p As Integer = pair.IndexOf("="c)
            values(pair.Substring(0, p)) = Uri.UnescapeDataString(pair.Substring(p + 1))
        Next

        Dim t As New TrackInfo_Type(values("Filepath"), values("Title"),
                                    Double.Parse(values("StartTime"), inv), Double.Parse(values("Duration"), inv),
                                    values("FileType"), Long.Parse(values("Filesize"), inv),
                                    Integer.Parse(values("SampleRate"), inv), Integer.Parse(values("BitPerSample"), inv))
        t.Artist = values("Artist")
        t.isPartialFormat = True
        Return t
    End Function
End Module
