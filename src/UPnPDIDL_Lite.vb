' Models a DIDL-Lite metadata document as XML-serializable classes and converts it to and from
' text. ContainerItem stands for both containers and items. Add files each entry into the item
' list or the container list by the ending of its id, and XmlSerializer writes those lists as item
' and container elements under the root. Serialize then drops the XML declaration and swaps the
' root tag for a fixed one declaring the default, dc, upnp and dlna namespaces. Deserialize reads
' such text back and returns Nothing on blank or unparsable input.
#Region "Imports"

Imports System.Collections.Generic
Imports System.Xml.Serialization
Imports System.IO

#End Region ' Imports

<Serializable(), XmlRoot("DIDL-Lite", Namespace:="urn:schemas-upnp-org:metadata-1-0/DIDL-Lite/")>
Public Class UPnPDIDL_Lite

    ''' <summary>
    ''' Holds the attributes and dc/upnp elements of one entry. Fields left as Nothing are omitted
    ''' by XmlSerializer, which is how a container ends up with no res or artist and an item with no
    ''' searchable attribute.
    ''' </summary>
    Public Class ContainerItem
        ''' <summary>
        ''' Results에 한개의 개체정보를 추가한다.
        ''' </summary>
        ''' <param name="container_ID"></param>
        ''' <param name="parent_ID"></param>
        ''' <param name="dcTitle"></param>
        ''' <param name="upnpClass"></param>
        Public Sub New(ByVal container_ID As String, ByVal parent_ID As String, ByVal dcTitle As String, ByVal upnpClass As String)
            ' In this container form initValue is not called, so artist, album, creator,
            ' albumArtURI and res stay Nothing and are left out of the serialized container;
            ' restricted "1" and searchable "0" are written as attribute text.
            id = container_ID
            parentID = parent_ID
            restricted = "1"
            searchable = "0"

            'dc meta info
            title = dcTitle
            [class] = upnpClass

        End Sub

        <XmlAttribute("id")> Public id As String
        <XmlAttribute("parentID")> Public parentID As String
        <XmlAttribute("restricted")> Public restricted As String    'true/false
        <XmlAttribute("searchable")> Public searchable As String    'Container에만 있음  true/false

        'dc 
        <XmlElement("title", Namespace:="http://purl.org/dc/elements/1.1/")> Public title As String
        <XmlElement("creator", Namespace:="http://purl.org/dc/elements/1.1/")> Public creator As String
        <XmlElement("date", Namespace:="http://purl.org/dc/elements/1.1/")> Public [date] As String
        <XmlElement("genre", Namespace:="http://purl.org/dc/elements/1.1/")> Public genre As String

        'upnp
        <XmlElement("artist", Namespace:="urn:schemas-upnp-org:metadata-1-0/upnp/")> Public artist As String
        <XmlElement("album", Namespace:="urn:schemas-upnp-org:metadata-1-0/upnp/")> Public album As String
        <XmlElement("albumArtURI", Namespace:="urn:schemas-upnp-org:metadata-1-0/upnp/")> Public albumArtURI As String
        <XmlElement("class", Namespace:="urn:schemas-upnp-org:metadata-1-0/upnp/")> Public [class] As String

        ''' <summary>
        ''' Sets placeholder values for items: "?" marks unknown text fields, and a fresh res_Class
        ''' supplies its default duration, protocolInfo and URL. An item made with the parameterless
        ''' constructor therefore still serializes with a res element and non-empty title, artist,
        ''' album and creator.
        ''' </summary>
        Private Sub initValue()
            id = ""
            parentID = ""
            restricted = "1"
            title = "?"
            artist = "?"
            album = "?"
            creator = "?"
            [class] = "object.item.audioItem.musicTrack"
            res = New res_Class
        End Sub

        ''' <summary>
        ''' MusicItem
        ''' </summary>
        Public Class res_Class
            <XmlAttribute("duration")> Public duration As String 'Track Play Time ex "00:06:50" 6min 50sec
            <XmlAttribute("size")> Public size As String  'byte
            <XmlAttribute("bitrate")> Public bitrate As String 'bytes per sec sample*chanels*bit/8

            '필수항목.
            <XmlAttribute("bitsPerSample")> Public bitsPerSample As String  '-- 1 sample의 bit ex.16
            <XmlAttribute("sampleFrequency")> Public sampleFrequency As String '--sample rate  ex. 43100
            <XmlAttribute("nrAudioChannels")> Public nrAudioChannels As String '--channels 
            <XmlAttribute("protocolInfo")> Public protocolInfo As String

            <XmlText> Public Value As String

            ''' <summary>
            ''' The bitrate is in bytes per second. For example, 44100 Hz × 2 channels × 16 bits / 8
            ''' gives "176400".
            ''' </summary>
            Public Sub SetValue(ByVal filesize As UInteger, ByVal bits As Integer, ByVal sampleRate As Integer, ByVal Channels As Integer)
                ' Fills only size and the audio-format attributes; duration, protocolInfo and the
                ' URL in Value keep what they held. Example: 48000 Hz, 2 channels and 24 bits give
                ' 48000 × 2 × 24 = 2304000, and integer division by 8 gives bitrate "288000".
                size = filesize.ToString
                bitrate = (sampleRate * Channels * bits \ 8).ToString
                bitsPerSample = bits.ToString
                sampleFrequency = sampleRate.ToString
                nrAudioChannels = Channels.ToString

            End Sub

            ''' <summary>
            ''' Numeric arguments become attribute text through implicit conversion to String.
            ''' Bitrate uses the same bytes-per-second formula as SetValue, so 44100 Hz, 1 channel
            ''' and 16 bits give "88200".
            ''' </summary>
            Public Sub New(ByVal uri As String, ByVal filesize As UInteger, ByVal bitdepth As Integer, ByVal sampleRate As Integer, ByVal Channels As Integer, ByVal duration As String, ByVal protocolInfo As String)
                Value = uri
                size = filesize
                bitsPerSample = bitdepth
                sampleFrequency = sampleRate
                bitrate = (sampleRate * Channels * bitdepth \ 8).ToString
                nrAudioChannels = Channels

                Me.duration = duration
                Me.protocolInfo = protocolInfo
            End Sub

            ''' <summary>
            ''' Defaults used by initValue and by XmlSerializer when it rebuilds a res element;
            ''' attribute and text values found in the XML replace them.
            ''' </summary>
            Public Sub New()
                duration = "00:00:00"
                protocolInfo = "http-get:*:audio/wav:*"
                Value = "http://127.0.0.1/fail"
            End Sub
        End Class

        ''' <summary>
        ''' Written as the res element, whose text is the media URL. It is Nothing for entries built
        ''' with the container constructor, so no res element is written for them.
        ''' </summary>
        <XmlElement("res")> Public res As res_Class

        ''' <summary>
        ''' Runs initValue first so every field not assigned here keeps its placeholder, then
        ''' replaces res with the caller's resValue; passing Nothing drops the res element. The
        ''' class is always set to a music track and searchable is cleared. For Add to file the
        ''' entry as an item, item_ID must end with "I".
        ''' </summary>
        Public Sub New(ByVal item_ID As String, ByVal parent_ID As String, TrackTitle As String, ByVal AlbumArtURI As String, ByVal artist As String, ByVal album As String, ByVal creator As String, ByVal resValue As res_Class)
            initValue()
            res = resValue

            '-- 기본속성  
            id = item_ID
            parentID = parent_ID
            restricted = "1"
            Me.albumArtURI = AlbumArtURI
            searchable = Nothing
            [class] = "object.item.audioItem.musicTrack"
            '-- 속성 끝

            '-- dc  
            title = TrackTitle
            Me.artist = artist
            Me.album = album
            Me.creator = creator

            '-- dc 속성 끝
        End Sub
        ''' <summary>
        ''' XmlSerializer needs this parameterless constructor; elements present in parsed XML
        ''' overwrite the placeholders from initValue, and absent ones keep them.
        ''' </summary>
        Public Sub New()
            initValue()
        End Sub
    End Class

    ''' <summary>
    ''' Both lists stay Nothing until Add files the first entry into one of them. Each entry is
    ''' written directly under the root as item or container, with no wrapping element.
    ''' </summary>
    <XmlElement("item")>
    Public ItemList As List(Of ContainerItem)
    <XmlElement("container")>
    Public containerList As List(Of ContainerItem)
    ''' <summary>
    ''' Returns Nothing for input that is empty or only whitespace, and for any text XmlSerializer
    ''' rejects, such as a root not named DIDL-Lite in the DIDL-Lite namespace. Otherwise each list
    ''' holds the parsed entries of its kind, or stays Nothing when there are none.
    ''' </summary>
    Public Shared Function Deserialize(ByVal sResult As String) As UPnPDIDL_Lite

        If sResult.Trim = "" Then Return Nothing
        Dim _serializer As New XmlSerializer(GetType(UPnPDIDL_Lite))
        Dim lite As New UPnPDIDL_Lite
        Using reader As New StringReader(sResult)
            Try
                lite = DirectCast(_serializer.Deserialize(reader), UPnPDIDL_Lite)
            Catch ex As Exception
                Debug.Print("Deserialize 실패")
                Return Nothing
            End Try
        End Using
        Return lite
    End Function

    ''' <summary>
    ''' Works in steps: serialize with the prefix map, split the text into lines, drop the first
    ''' line, then replace the root start tag with a fixed one so the four namespace declarations
    ''' always appear in the same order.
    ''' </summary>
    Public Function Serialize() As String
        Dim xns As New XmlSerializerNamespaces
        xns.Add("", "urn:schemas-upnp-org:metadata-1-0/DIDL-Lite/")
        xns.Add("dc", "http://purl.org/dc/elements/1.1/")
        xns.Add("upnp", "urn:schemas-upnp-org:metadata-1-0/upnp/")
        xns.Add("dlna", "urn:schemas-dlna-org:metadata-1-0/")
        'namespace을 리프레시.
        Dim _serializer As New XmlSerializer(Me.GetType)
        Using writer As New StringWriter
            _serializer.Serialize(writer, Me, xns)
            Dim src As String = writer.ToString
            ''namespace 제거
            Dim lines As String() = src.Split(vbCrLf.ToCharArray, StringSplitOptions.RemoveEmptyEntries)
            Dim index As Integer = 0
            ' Take(0) joined with Skip(1) keeps every line except index 0, the XML declaration the
            ' writer puts first.
            lines = (lines.Take(index).Concat(lines.Skip(index + 1))).ToArray
            ' A document with no entries comes as one self-closing root tag, which needs its end tag.
            Dim bEmpty As Boolean = lines(0).EndsWith("/>")
            lines(0) = "<DIDL-Lite xmlns=""urn:schemas-upnp-org:metadata-1-0/DIDL-Lite/"" xmlns:dc=""http://purl.org/dc/elements/1.1/"" xmlns:upnp=""urn:schemas-upnp-org:metadata-1-0/upnp/"" xmlns:dlna=""urn:schemas-dlna-org:metadata-1-0/"">"
            If bEmpty Then lines(0) &= "</DIDL-Lite>"

            ' Lines are rejoined with CRLF, so the result always uses CRLF line endings.
            Return String.Join(vbCrLf, lines)
        End Using
    End Function

    ''' <summary>
    ''' Wraps a single entry in a temporary document. Add always puts it into one of the lists, so
    ''' the root here is never self-closing and no empty-document handling is needed.
    ''' </summary>
    Public Shared Function Serialize(ByVal p As ContainerItem) As String
        Dim src As New UPnPDIDL_Lite
        src.Add(p)

        Dim xns As New XmlSerializerNamespaces
        xns.Add("", "urn:schemas-upnp-org:metadata-1-0/DIDL-Lite/")
        xns.Add("dc", "http://purl.org/dc/elements/1.1/")
        xns.Add("upnp", "urn:schemas-upnp-org:metadata-1-0/upnp/")
        xns.Add("dlna", "urn:schemas-dlna-org:metadata-1-0/")

        Dim _serializer As New XmlSerializer(src.GetType)
        Using writer As New StringWriter
            _serializer.Serialize(writer, src, xns)
            Dim result As String = writer.ToString
            ''namespace 제거
            Dim lines As String() = result.Split(vbCrLf.ToCharArray, StringSplitOptions.RemoveEmptyEntries)
            Dim index As Integer = 0
            lines = (lines.Take(index).Concat(lines.Skip(index + 1))).ToArray
            lines(0) = "<DIDL-Lite xmlns=""urn:schemas-upnp-org:metadata-1-0/DIDL-Lite/"" xmlns:dc=""http://purl.org/dc/elements/1.1/"" xmlns:upnp=""urn:schemas-upnp-org:metadata-1-0/upnp/"" xmlns:dlna=""urn:schemas-dlna-org:metadata-1-0/"">"
            Return String.Join(vbCrLf, lines)
        End Using
    End Function
    ''' <summary>
    ''' An id ending in uppercase "I" (for example "12I") makes an item; any other id (for example
    ''' "12" or "12i") makes a container. The check is case-sensitive and needs id to be set.
    ''' </summary>
    Public Sub Add(ByVal containerItem As UPnPDIDL_Lite.ContainerItem)
        If containerItem.id.EndsWith("I") Then
            AddItem(containerItem)
        Else
            AddContainer(containerItem)
        End If
    End Sub
    Private Sub AddContainer(ByVal containerItem As UPnPDIDL_Lite.ContainerItem)
        ' Creating the list only on first use keeps an empty kind at Nothing, so no elements of
        ' that kind are written.
        If containerList Is Nothing Then containerList = New List(Of ContainerItem)
        containerList.Add(containerItem)
    End Sub
    Private Sub AddItem(ByVal containerItem As UPnPDIDL_Lite.ContainerItem)
        If ItemList Is Nothing Then ItemList = New List(Of ContainerItem)
        ItemList.Add(containerItem)

    End Sub

End Class
