' Builds the AVTransport LastChange event document from a set of state variables. The SetValue
' overloads copy action results into Currentvalues, while Oldvalues is a JSON-cloned snapshot of
' it. GetBody lists either all variables or only those that differ between the two, as escaped
' XML, and Serialize wraps that body in a propertyset document. Calling copyCurrentToOldValues
' moves the baseline that later changed-only bodies are compared against.
Imports System.Text
Imports System.Collections.Generic
Imports System.Web
Public Class UPnPEventNotifyMessage_AVTransport

    ''' <summary>
    ''' Holds one state variable per public field. The initial values are the state before any
    ''' SetValue call and, through the constructor, the first baseline.
    ''' </summary>
    Public Class [Event]
        <Xml.Serialization.XmlElement(), Xml.Serialization.XmlAttribute("InstanceID")> Public InstanceID As Integer = 0

        Public CurrentPlayMode As UPnPAVTransportActions.CurrentPlayMode_Enum = UPnPAVTransportActions.CurrentPlayMode_Enum.NORMAL
        Public CurrentRecordQualityMode As String = "NOT_IMPLEMENTED"
        Public CurrentTrack As Integer = 0
        Public CurrentTrackURI As String = ""
        Public CurrentTrackDuration As String = "0:00:00"
        Public CurrentTrackMetaData As String = ""
        Public TransportStatus As String = "OK"
        Public TransportPlaySpeed As Integer = 1
        Public TransportState As UPnPAVTransportActions.TransportState_Enum = UPnPAVTransportActions.TransportState_Enum.STOPPED
        Public AVTransportURI As String = ""
        Public AVTransportURIMetaData As String = ""
        Public NextAVTransportURI As String = "NOT_IMPLEMENTED"
        Public NextAVTransportURIMetaData As String = "NOT_IMPLEMENTED"
        Public NumberOfTracks As Integer = 0
        Public CurrentMediaDuration As String = "0:00:00"
        Public PossibleRecordQualityModes As String = "NOT_IMPLEMENTED"
        Public PossibleRecordStorageMedia As String = "NOT_IMPLEMENTED"
        Public PlaybackStorageMedium As String = "NOT_IMPLEMENTED"  '* "NONE,NETWORK,HDD,CD-DA,UNKNOWN"
        Public CurrentTransportActions As String = "Play,Pause,Stop,Seek,Next,Previous"  '* "Play,Pause,Stop,Seek,Next,Previous" :Play,Pause,Stop
        Public RecordStorageMedium As String = "NOT_IMPLEMENTED"    '* "NOT_IMPLEMENTED" :NONE,NETWORK,HDD,CD-DA,UNKNOWN
        Public RecordMediumWriteStatus As String = "NOT_IMPLEMENTED"    '* "NOT_IMPLEMENTED" :NONE,NETWORK,HDD,CD-DA,UNKNOWN
        Public PossiblePlaybackStorageMedia As String = "NONE,NETWORK,HDD,CD-DA,UNKNOWN"
    End Class

    Public Currentvalues As [Event] = New [Event]
    Public Oldvalues As [Event]

#Region "Methods"

    ''' <summary>
    ''' Makes a deep copy by serializing to JSON and reading the text back into a fresh Event.
    ''' Returns Nothing when the read-back reports failure.
    ''' </summary>
    Function CloneValues(ByVal values As [Event]) As [Event]
        Dim jsonString As String = UPnPCommon.SerializeStringJSON(values)
        Dim newValue As New [Event]
        If UPnPCommon.DeSerializeStringJSON(newValue, jsonString) Then Return newValue

        Return Nothing
    End Function

    Sub SetValue(ByVal instanceID As Integer, ByVal p As UPnPAVTransportActions.GetTransportSettings)
        With Currentvalues
            ' PlayMode must match a member name of CurrentPlayMode_Enum exactly, because
            ' Enum.Parse here is case-sensitive and throws ArgumentException for unknown names.
            .CurrentPlayMode = [Enum].Parse(GetType(UPnPAVTransportActions.CurrentPlayMode_Enum), p.PlayMode)
            .CurrentRecordQualityMode = p.RecQualityMode
        End With
    End Sub
    Sub SetValue(ByVal instanceID As Integer, ByVal p As UPnPAVTransportActions.GetPositionInfo)
        With Currentvalues
            .CurrentTrack = p.Track
            .CurrentTrackURI = p.TrackURI
            .CurrentTrackDuration = p.TrackDuration
            .CurrentTrackMetaData = p.TrackMetaData
        End With
    End Sub
    Sub SetValue(ByVal instanceID As Integer, ByVal p As UPnPAVTransportActions.GetTransportInfo)
        With Currentvalues
            .TransportStatus = p.CurrentTransportStatus
            ' Same rule for the transport state text and TransportState_Enum.
            .TransportState = [Enum].Parse(GetType(UPnPAVTransportActions.TransportState_Enum), p.CurrentTransportState)
            .TransportPlaySpeed = p.CurrentSpeed
        End With
    End Sub
    Sub SetValue(ByVal instanceID As Integer, ByVal p As UPnPAVTransportActions.GetMediaInfo)
        With Currentvalues
            .AVTransportURI = p.CurrentURI
            .AVTransportURIMetaData = p.CurrentURIMetaData
            .NextAVTransportURI = p.NextURI
            .NextAVTransportURIMetaData = p.NextURIMetaData
            .NumberOfTracks = p.NrTracks
            .CurrentMediaDuration = p.MediaDuration
        End With
    End Sub
    Sub SetValue(ByVal instanceID As Integer, ByVal p As UPnPAVTransportActions.SetAVTransportURI)
        With Currentvalues
            .AVTransportURI = p.CurrentURI
            .AVTransportURIMetaData = p.CurrentURIMetaData
        End With
    End Sub
    Sub SetValue(ByVal instanceID As Integer, ByVal p As UPnPAVTransportActions.SetNextAVTransportURI)
        With Currentvalues
            .NextAVTransportURI = p.NextURI
            .NextAVTransportURIMetaData = p.NextURIMetaData
        End With
    End Sub
    Sub SetValue(ByVal instanceID As Integer, ByVal p As UPnPAVTransportActions.TransportState_Enum)
        With Currentvalues
            .TransportState = p
        End With
    End Sub

    Private Function GetBody(ByVal instancdID As Integer, ByVal scope As UPnPEventNotify.NotifyScope_enum) As String
        Dim property_list As Dictionary(Of String, String)
        ' With the changed-only scope, an empty difference gives Nothing, which Serialize passes
        ' on so no event is built. The all-values scope always produces a body.
        If scope = UPnPEventNotify.NotifyScope_enum.변경된_값만 Then
            property_list = UPnPCommon.getDifferenceValues(Oldvalues, Currentvalues)
            If property_list.Count = 0 Then Return Nothing
        Else
            property_list = UPnPCommon.getAllValues(Currentvalues)
        End If

        Dim sb As String = ""

        ' The Event element is written as literal text in the AVT metadata namespace. Its single
        ' InstanceID element holds each variable as an empty element with a val attribute.
        sb &= "<Event xmlns=""urn:schemas-upnp-org:metadata-1-0/AVT/"">"
        sb &= String.Format("<InstanceID val=""{0}"">", instancdID.ToString)
        For Each item In property_list
            Dim v As String = item.Value
            ' Every value is encoded twice, once for the Event XML and once for the LastChange
            ' text it travels in, so a "<" ends as "&amp;lt;" and a "&" as "&amp;amp;".
            v = HttpUtility.HtmlEncode(HttpUtility.HtmlEncode(v))
            sb &= String.Format("<{0} val=""{1}""/>", item.Key, v)
        Next
        sb &= "</InstanceID>"

        sb &= "</Event>"
        ' Escaping the brackets last turns the whole Event into text content of LastChange. After
        ' double encoding the values contain no raw < or >, so only markup changes; for example,
        ' <CurrentTrack val="3"/> becomes &lt;CurrentTrack val="3"/&gt;.
        sb = Replace(sb, "<", "&lt;")
        sb = Replace(sb, ">", "&gt;")

        Return sb
    End Function

    Public Function Serialize(ByVal instancdID As Integer, ByVal scope As UPnPEventNotify.NotifyScope_enum) As String
        Dim body As String = GetBody(instancdID, scope)
        ' In VB, comparing a String to Nothing with = is also true for an empty string.
        If body = Nothing Then Return Nothing
        Dim sb As String = ""
        sb &= "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf
        ' The escaped body goes in as-is, inside a single LastChange property.
        sb &= "<e:propertyset xmlns:e=""urn:schemas-upnp-org:event-1-0""><e:property><LastChange>"
        sb &= body
        sb &= "</LastChange></e:property></e:propertyset>"
        Return sb
    End Function
    ''' <summary>
    ''' After this call, differences are measured from the values at this moment.
    ''' </summary>
    Public Sub copyCurrentToOldValues()
        Oldvalues = CloneValues(Currentvalues)
    End Sub

    ''' <summary>
    ''' Takes the snapshot at once, so the first changed-only body is compared against the initial
    ''' values.
    ''' </summary>
    Public Sub New()
        copyCurrentToOldValues()
    End Sub

#End Region
End Class
