''' <summary>
''' Turns raw UPnP event SUBSCRIBE and UNSUBSCRIBE requests into Subscription_type records, builds
''' the XML property-set bodies of NOTIFY event messages for the rendering-control,
''' connection-manager and content-directory services, holds plain field classes for service action
''' arguments and replies, and runs a small pattern-driven tokenizer. Parse reads the request line
''' and headers into one record, then classifies it as an initial subscribe, a renewal or an
''' unsubscribe, setting ErrorMessage to an HTTP status line for some rejections. The
''' connection-manager and content-directory message classes each keep a Currentvalues record and an
''' Oldvalues snapshot cloned through JSON. SetValue updates the current record, Serialize wraps
''' GetBody's property list in a propertyset envelope, and copyCurrentToOldValues resets the
''' baseline. SimpleParser needs its patterns added with AddPattern before Parsing consumes a source
''' string from the front, one pattern at a time.
''' </summary>
Public Class UPnPEventParser
    ''' <summary>
    ''' NONE is only a starting value; Parse replaces it before it returns a record, so a returned
    ''' record never carries NONE.
    ''' </summary>
    Public Enum SubscribeType_enum
        NONE
        SUBSCRIBE_INIT
        SUBSCRIBE_RENEW
        UNSUBSCRIBE
    End Enum
    Public Class Subscription_type
        Public SubscribeType As SubscribeType_enum = SubscribeType_enum.NONE
        Public PublisherPath As String
        Public Host As String
        ''' <summary>
        ''' Starts empty rather than Nothing, so isInitialSubscription and isRenewSubscription can
        ''' read Count on a request that had no CALLBACK header.
        ''' </summary>
        Public CallbackList As List(Of String) = New List(Of String)
        Public NT As String
        Public SID As String
        ''' <summary>
        ''' Every new record gets a fresh GUID; a SID header later overwrites it with the value
        ''' taken from that header.
        ''' </summary>
        Public UUID As String = System.Guid.NewGuid.ToString
        ''' <summary>
        ''' Default and floor in seconds; Parse raises any smaller requested timeout back to 1800.
        ''' </summary>
        Public TimeOut As Integer = 1800
    End Class

    ''' <summary>
    ''' Returns Nothing on any rejection; ErrorMessage is "412 Precondition Failed" or "400 Bad
    ''' Request" for some of them and stays empty for the rest, such as a malformed request line or
    ''' a zero timeout.
    ''' </summary>
    Public Function Parse(ByVal sDATA As String, ByRef ErrorMessage As String) As Subscription_type
        ErrorMessage = ""
        Dim lines() As String = Split(sDATA, vbCrLf)
        ' The request line must split into exactly three space-separated parts, for example
        ' "SUBSCRIBE /path HTTP/1.1", or Parse gives up with no error text.
        Dim requestParts() As String = Split(lines(0), " ")
        If requestParts.Count <> 3 Then Return Nothing
        If requestParts(0) <> "SUBSCRIBE" And requestParts(0) <> "UNSUBSCRIBE" Then Return Nothing
        Dim usub As Subscription_type = New Subscription_type
        ' SUBSCRIBE leaves the type at NONE here; the header checks after the loop decide between
        ' initial and renewal.
        If requestParts(0) = "UNSUBSCRIBE" Then usub.SubscribeType = SubscribeType_enum.UNSUBSCRIBE
        usub.PublisherPath = requestParts(1)
        For i As Integer = 1 To lines.Count - 1
            Dim sline As String = lines(i)
            ' Lines without a colon, such as the blank line ending the headers, are skipped.
            If InStr(sline, ":") = 0 Then Continue For
            Dim sname As String = GetBeforeStringModify(sline, ":").ToUpper
            ' CALLBACK must match exactly, while the other header names only need to start with
            ' the keyword.
            If sname = "CALLBACK" Then
                ' A CALLBACK value with no <...> entry makes GetHostList return Nothing, which is
                ' rejected with 412.
                usub.CallbackList = GetHostList(sline.Trim)
                If usub.CallbackList Is Nothing Then
                    ErrorMessage = "412 Precondition Failed"
                    Return Nothing
                End If
            ElseIf sname.StartsWith("HOST") Then
                usub.Host = sline.Trim
            ElseIf sname.StartsWith("NT") Then
                usub.NT = sline.Trim
            ElseIf sname.StartsWith("SID") Then
                usub.SID = sline.Trim
                ' The SID value must begin with "uuid:" in any letter case, otherwise the request
                ' is rejected with 412.
                If sline.Trim.ToUpper.StartsWith("UUID:") = False Then
                    ErrorMessage = "412 Precondition Failed"
                    Return Nothing
                End If
                usub.UUID = GetAfterStringRev(sline.Trim, ":")
            ElseIf sname.StartsWith("TIMEOUT") Then
                ' Reads the text after the first hyphen, so "Second-300" yields "300".
                Dim timeoutText As String = GetAfterString(sline.Trim, "-").ToUpper.Trim
                usub.TimeOut = Val(timeoutText)
                ' Val returns 0 for text that does not start with a number, so "Second-infinite"
                ' or a missing hyphen rejects the request with no error text.
                If usub.TimeOut = 0 Then Return Nothing
            End If
        Next
        ' Example: a requested 300 seconds becomes 1800, while 3600 is kept.
        If usub.TimeOut < 1800 Then usub.TimeOut = 1800
        ' An unsubscribe is returned without checking CALLBACK or NT.
        If usub.SubscribeType = SubscribeType_enum.UNSUBSCRIBE Then Return usub
        If isInitialSubscription(usub) = True And isRenewSubscription(usub) = True Then
            ErrorMessage = "400 Bad Request"
            Return Nothing
        End If
        If isInitialSubscription(usub) = True Then
            usub.SubscribeType = SubscribeType_enum.SUBSCRIBE_INIT
            Return usub
        End If
        ' A renewal is a request carrying neither CALLBACK nor NT; a request with only one of the
        ' two falls through to 400.
        If isRenewSubscription(usub) = True Then
            usub.SubscribeType = SubscribeType_enum.SUBSCRIBE_RENEW
            Return usub
        End If
        ErrorMessage = "400 Bad Request"
        Return Nothing
    End Function

    ''' <summary>
    ''' Cuts the first LeftSide...RightSide pair out of text through the ByRef parameter and returns
    ''' what lay between them, or Nothing when no complete pair remains.
    ''' </summary>
    Private Function GetInsideString(ByRef text As String, LeftSide As String, RightSide As String) As String
        Dim iLeft As Integer = text.IndexOf(LeftSide)
        If iLeft = -1 Then Return Nothing
        If text.IndexOf(RightSide, iLeft + LeftSide.Length) = -1 Then Return Nothing
        ' The length works out to the inner text only when LeftSide is one character: for
        ' "<a><b>", iLeft is 0 and ">" is at 2, so the length is 1 and the result is "a".
        Dim RT As String = text.Substring(iLeft + LeftSide.Length, text.IndexOf(RightSide, iLeft + LeftSide.Length) - iLeft - 1)
        ' Removing the delimiters together with the inner text leaves "<b>" in the example, so the
        ' next call returns "b".
        text = text.Remove(iLeft, RT.Length + LeftSide.Length + RightSide.Length)
        Return RT
    End Function
    Private Function GetHostList(text As String) As List(Of String)
        Dim rtList As List(Of String) = New List(Of String)
        Dim sitem As String
        Do
            sitem = GetInsideString(text, "<", ">")
            text.Trim()
            If sitem IsNot Nothing Then rtList.Add(sitem)
        Loop Until sitem Is Nothing
        If rtList.Count = 0 Then Return Nothing
        Return rtList
    End Function
    ''' <summary>
    ''' True only for a non-unsubscribe with at least one callback and an NT header.
    ''' </summary>
    Public Function isInitialSubscription(subscription As Subscription_type) As Boolean
        With subscription
            If .SubscribeType = SubscribeType_enum.UNSUBSCRIBE Then Return False
            If .CallbackList.Count = 0 Then Return False
            If .NT Is Nothing Then Return False
        End With
        Return True
    End Function

    ''' <summary>
    ''' True only for a non-unsubscribe with no callback and no NT header, the shape of a renewal
    ''' that relies on SID.
    ''' </summary>
    Public Function isRenewSubscription(subscription As Subscription_type) As Boolean
        With subscription
            If .SubscribeType = SubscribeType_enum.UNSUBSCRIBE Then Return False
            If .CallbackList.Count <> 0 Then Return False
            If .NT IsNot Nothing Then Return False
        End With
        Return True
    End Function
End Class
Public Class UPnPEventNotifyMessage_RenderingControl
    Public Function Serialize() As String
        ' The body is fixed text stored in the project resources; no current state goes into it.
        Return My.Resources.RenderingControlEventMessage
    End Function
End Class
Public Class UPnPEventNotifyMessage_ConnectionManager
    Public Enum Scope_enum
        전체
        변경된_값만
    End Enum
    ''' <summary>
    ''' Values to be reported next; SetValue and the constructor write here.
    ''' </summary>
    Public Currentvalues As [Event]
    ''' <summary>
    ''' Snapshot that the changed-only body is compared against.
    ''' </summary>
    Public Oldvalues As [Event]

    ''' <summary>
    ''' Round-trips through JSON text into a new [Event], so the copy is a separate object from its
    ''' source; returns Nothing if deserializing fails.
    ''' </summary>
    Public Function CloneValues(values As [Event]) As [Event]
        Dim sjson As String = SerializeStringJSON(values)
        Dim rtEvent As [Event] = New [Event]
        If DeSerializeStringJSON(rtEvent, sjson) Then Return rtEvent Else Return Nothing
    End Function

    Public Sub SetValue(p As UPnPConnectionManagerActions.ProtocolInfo)
        With Currentvalues
            .SourceProtocolInfo = p.Source
            .SinkProtocolInfo = p.Sink
        End With
    End Sub
    Public Sub SetValue(p As UPnPConnectionManagerActions.GetCurrentConnectionIDs)
        With Currentvalues
            ' CInt on the string works for a single number such as "0"; text that is not a number
            ' throws.
            .CurrentConnectionIDs = CInt(p.ConnectionIDs)
        End With
    End Sub

    Private Function GetBody(scope As Scope_enum) As String
        Dim ht As Dictionary(Of String, String)
        ' Changed-only mode sends just the differences from Oldvalues and yields Nothing when
        ' nothing differs, so no message is built.
        If scope = Scope_enum.변경된_값만 Then
            ht = getDifferenceValues(Oldvalues, Currentvalues)
            If ht.Count = 0 Then Return Nothing
        Else
            ht = getAllValues(Currentvalues)
        End If
        Dim srtList As String = ""
        ' Each entry becomes one property element: key K with value V gives
        ' "<e:property><K>V</K></e:property>", with V XML-escaped first.
        For Each ditem In ht
            srtList &= "<e:property>"
            Dim Value As String = ditem.Value
            Value = XmlEscape(Value)
            srtList &= $"<{ditem.Key}>{Value}</{ditem.Key}>"
            srtList &= "</e:property>"
        Next
        Return srtList
    End Function
    Public Function Serialize(scope As UPnPEventNotify.NotifyScope_enum) As String
        Dim sBody As String = GetBody(scope)
        ' A String compared with Nothing is also true for "", so an empty body gives Nothing as
        ' well.
        If sBody = Nothing Then Return Nothing
        Dim srtList As String = ""
        srtList &= "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf
        srtList &= "<e:propertyset xmlns:e=""urn:schemas-upnp-org:event-1-0"">"
        srtList &= sBody
        srtList &= "</e:propertyset>"
        Return srtList
    End Function
    ''' <summary>
    ''' Resets the baseline after a message so that the next changed-only body reports only later
    ''' changes.
    ''' </summary>
    Public Sub copyCurrentToOldValues()
        Oldvalues = CloneValues(Currentvalues)
    End Sub
    Public Class [Event]
        Public SourceProtocolInfo As String = ""
        Public SinkProtocolInfo As String = ""
        Public CurrentConnectionIDs As Integer = 0
    End Class
    Public Sub New(p As UPnPConnectionManagerActions.ProtocolInfo, IDs As UPnPConnectionManagerActions.GetCurrentConnectionIDs)
        Currentvalues = New [Event]
        With Currentvalues
            .SourceProtocolInfo = p.Source
            .SinkProtocolInfo = p.Sink
            .CurrentConnectionIDs = CInt(IDs.ConnectionIDs)
        End With
        ' Both records start equal, so a changed-only body before any SetValue is Nothing.
        Oldvalues = CloneValues(Currentvalues)
    End Sub
End Class
Public Class UPnPEventNotifyMessage_ContentDirectory
    Public Enum Scope_enum
        전체
        변경된_값만
    End Enum
    Public Currentvalues As [Event]
    Public Oldvalues As [Event]
    Public Function CloneValues(values As [Event]) As [Event]
        Dim sjson As String = SerializeStringJSON(values)
        Dim rtEvent As [Event] = New [Event]
        If DeSerializeStringJSON(rtEvent, sjson) Then Return rtEvent Else Return Nothing
    End Function
    ''' <summary>
    ''' Unlike the connection-manager version, neither branch compares against Oldvalues.
    ''' </summary>
    Private Function GetBody(scope As Scope_enum) As String
        Dim ht As Dictionary(Of String, String) = New Dictionary(Of String, String)
        If scope = Scope_enum.변경된_값만 Then
            ' Each changed-only body raises SystemUpdateID by one before all current values are
            ' listed, so two calls in a row report two different IDs.
            Currentvalues.SystemUpdateID += 1
            ht = getAllValues(Currentvalues)
        Else
            ' The other mode always has two entries, the current SystemUpdateID and an empty
            ' ContainerUpdateIDs, so its body is never empty.
            ht.Add("SystemUpdateID", Currentvalues.SystemUpdateID.ToString)
            ht.Add("ContainerUpdateIDs", "")
        End If
        Dim srtList As String = ""
        For Each ditem In ht
            srtList &= "<e:property>"
            Dim Value As String = ditem.Value
            Value = XmlEscape(Value)
            srtList &= $"<{ditem.Key}>{Value}</{ditem.Key}>"
            srtList &= "</e:property>"
        Next
        Return srtList
    End Function
    Public Function Serialize(scope As UPnPEventNotify.NotifyScope_enum) As String
        Dim sBody As String = GetBody(scope)
        If sBody = Nothing Then Return Nothing
        Dim srtList As String = ""
        srtList &= "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf
        srtList &= "<e:propertyset xmlns:e=""urn:schemas-upnp-org:event-1-0"">"
        srtList &= sBody
        srtList &= "</e:propertyset>"
        Return srtList
    End Function
    Public Class [Event]
        Public SystemUpdateID As UInteger = 0
        Public ContainerUpdateIDs As String = ""
    End Class
    ''' <summary>
    ''' Only stores the value; it is sent when a changed-only body lists all current values.
    ''' </summary>
    Public Sub SetValue(ContainerUpdateIDs As String)
        Me.Currentvalues.ContainerUpdateIDs = ContainerUpdateIDs
    End Sub
    Public Sub copyCurrentToOldValues()
        Oldvalues = CloneValues(Currentvalues)
    End Sub
    Public Sub New()
        Currentvalues = New [Event]
        Oldvalues = CloneValues(Currentvalues)
    End Sub
End Class

Public Class UPnPConnectionManagerActions
    Public Class ProtocolInfo
        Public Source As String
        Public Sink As String
        ''' <summary>
        ''' A renderer only receives, so its source list is empty and its sink lists every supported
        ''' protocol.
        ''' </summary>
        Public Sub SetAsMediaRenderer()
            Source = ""
            Sink = GetAllSupportedProtocolInfo()
        End Sub
        Public Sub SetAsMediaServer()
            Source = GetAllSupportedProtocolInfo()
            Sink = ""
        End Sub
        ''' <summary>
        ''' Device types other than renderer and server leave Source and Sink as Nothing.
        ''' </summary>
        Public Sub New(DeviceType As UPnPRootDevice.UPnPDeviceType_enum)
            Select Case DeviceType
                Case UPnPRootDevice.UPnPDeviceType_enum.MediaRenderer
                    SetAsMediaRenderer()
                Case UPnPRootDevice.UPnPDeviceType_enum.MediaServer
                    SetAsMediaServer()
            End Select
        End Sub
    End Class
    Public Class GetCurrentConnectionIDs
        Public ConnectionIDs As String
        Public Sub New()
            ' Kept as text; the connection-manager message converts it with CInt.
            ConnectionIDs = "0"
        End Sub
    End Class

    Public Class GetCurrentConnectionInfo
        Public InstanceID As Integer
        Public RcsID As Integer = 0
        Public AVTransportID As Integer = 0
        Public ProtocolInfo As String = ""
        Public PeerConnectionManager As String = "/"
        ''' <summary>
        ''' -1 together with the "/" peer manager marks a connection without a peer.
        ''' </summary>
        Public PeerConnectionID As Integer = -1
        Public Direction As String = "Input"
        Public Status As String = "Unknown"
        Public Sub New()
            InstanceID = 0
        End Sub
    End Class
End Class

Public Class UPnPRenderingControlActions
    Public Class GetVolume
        Public InstanceID As UInteger = 0
        ''' <summary>
        ''' The channel is held as the enum name text, "Master" by default.
        ''' </summary>
        Public Channel As String = Channel_enum.Master.ToString
    End Class
    Public Class GetVolumeResponse
        Public CurrentVolume As UShort
        Public Sub New(Value As UShort)
            CurrentVolume = Value
        End Sub
        ''' <summary>
        ''' Without an argument the reported volume is 100.
        ''' </summary>
        Public Sub New()
            CurrentVolume = 100
        End Sub
    End Class
    Public Class SetVolume
        Public InstanceID As UInteger = 0
        Public Channel As String = Channel_enum.Master.ToString
        Public DesiredVolume As UShort
        Public Sub New(NewVolumevalue As UShort)
            DesiredVolume = NewVolumevalue
        End Sub
        ''' <summary>
        ''' Leaves DesiredVolume at 0.
        ''' </summary>
        Public Sub New()

        End Sub
    End Class
    Public Enum Channel_enum
        Master
        LF
        RF
    End Enum
    Public Class GetMute
        Public InstanceID As UInteger = 0
        Public Channel As String = Channel_enum.Master.ToString
    End Class
    Public Class GetMuteResponse
        Public CurrentMute As Boolean = False
    End Class
    Public Class SetMute
        Public InstanceID As UInteger = 0
        Public Channel As String = Channel_enum.Master.ToString
        Public DesiredMute As Boolean = False
    End Class
End Class

Public Class UPnPContentDirectoryActions
    Public Enum BrowseFlag_enum
        BrowseMetadata
        BrowseDirectChildren
    End Enum
    Public Class Browse
        Public ObjectID As String
        Public BrowseFlag As String = BrowseFlag_enum.BrowseDirectChildren.ToString
        Public Filter As String
        Public StartingIndex As UInteger
        Public RequestedCount As UInteger
        Public SortCriteria As String
        Public Result As String
        Public NumberReturned As UInteger
        Public TotalMatches As UInteger
        Public UpdateID As UInteger
    End Class
    Public Class BrowseResponse
        Public Result As String
        Public NumberReturned As UInteger
        Public TotalMatches As UInteger
        Public UpdateID As UInteger
    End Class
    Public Class GetSearchCapabilities
        Public SearchCaps As String = "upnp:class,dc:title,upnp:artist"
    End Class
    Public Class GetSortCapabilities
        Public SortCaps As String = ""
    End Class
    Public Class GetSystemUpdateID
        Public Id As UInteger = 0
    End Class
    Public Class Search
        Public ContainerID As String
        Public SearchCriteria As String
        Public Filter As String
        Public StartingIndex As UInteger
        Public RequestedCount As UInteger
        Public SortCriteria As String
        Public Result As String
        Public NumberReturned As UInteger
        Public TotalMatches As UInteger
        Public UpdateID As UInteger
        ''' <summary>
        ''' Fills the three output fields in one call; UpdateID is left unchanged.
        ''' </summary>
        Public Sub SetResult(Result As String, ReturnedItemCount As UInteger, TotalMatchesCount As UInteger)
            Me.Result = Result
            Me.NumberReturned = ReturnedItemCount
            Me.TotalMatches = TotalMatchesCount
        End Sub
    End Class
End Class

Public Class SimpleParser
    Public Enum ParserPattern_Enum
        Keyword
        ID
        Vlaue_string
        Value_digit
    End Enum
    ''' <summary>
    ''' PatternList and ValueList are parallel: entry i of ValueList holds the keyword text or the
    ''' parsed value for pattern i.
    ''' </summary>
    Public PatternList As List(Of ParserPattern_Enum)
    Public ValueList As List(Of Object)
    Public Sub SetValue(Index As Integer, Value As Object)
        ' Digit slots are stored as Integer and all other slots as String, so GetValue returns an
        ' Object of either type.
        Select Case PatternList(Index)
            Case ParserPattern_Enum.Value_digit
                ValueList(Index) = CInt(Value)
            Case Else
                ValueList(Index) = CStr(Value)
        End Select
    End Sub
    ''' <summary>
    ''' The placeholder "" is replaced by Parsing; a Keyword pattern should use the overload that
    ''' supplies its text.
    ''' </summary>
    Public Sub AddPattern(Pattern As ParserPattern_Enum)
        PatternList.Add(Pattern)
        ValueList.Add("")
    End Sub
    Public Sub AddPattern(Pattern As ParserPattern_Enum, KeywordValue As String)
        PatternList.Add(Pattern)
        ValueList.Add(KeywordValue)
    End Sub
    Public Function GetValue(index As Integer) As Object
        Return ValueList(index)
    End Function
    Public Function Count() As Integer
        Return PatternList.Count
    End Function
    ''' <summary>
    ''' Example: patterns Keyword "SET", ID and Value_digit on "SET volume 42 rest" store "volume"
    ''' and 42 and leave " rest" in AfterParseString; a failure returns False with earlier slots
    ''' already filled.
    ''' </summary>
    Public Function Parsing(source As String, ByRef AfterParseString As String) As Boolean
        AfterParseString = source.Trim
        Dim err As Boolean = False
        For i As Integer = 0 To Count() - 1
            Select Case PatternList(i)
                Case ParserPattern_Enum.Keyword
                    AfterParseString = AfterParseString.Trim
                    ' The keyword must sit at the very start of the trimmed remainder; no word
                    ' boundary is checked, so "SETX" matches "SET" and leaves "X".
                    If AfterParseString.IndexOf(ValueList(i)) <> 0 Then Return False
                    AfterParseString = AfterParseString.Substring(ValueList(i).ToString.Count)
                Case ParserPattern_Enum.ID
                    Dim sID As String = GetID(AfterParseString, err)
                    If err = True Then Return False
                    SetValue(i, sID)
                Case ParserPattern_Enum.Vlaue_string
                    Dim sValue As String = GetString(AfterParseString, err)
                    If err = True Then Return False
                    SetValue(i, sValue)
                Case ParserPattern_Enum.Value_digit
                    Dim sdigit As String = GetDigit(AfterParseString, err)
                    If err = True Then Return False
                    SetValue(i, sdigit)
            End Select
        Next
        Return True
    End Function
    ''' <summary>
    ''' Takes the leading run of letters; digits and other characters end it, so "vol2 x" gives
    ''' "vol" and leaves "2 x".
    ''' </summary>
    Private Function GetID(ByRef AfterParseString As String, ByRef bError As Boolean) As String
        AfterParseString = AfterParseString.Trim
        ' bError is only ever set to True on failure, which is why Parsing returns as soon as it
        ' sees it.
        If AfterParseString.Count = 0 OrElse Char.IsLetter(AfterParseString(0)) = False Then
            bError = True
            Return ""
        End If
        For i = 0 To AfterParseString.Count - 1
            If Char.IsLetter(AfterParseString(i)) = False Then
                bError = False
                ' Inclusive end index i - 1 keeps exactly the i letters before the first
                ' non-letter.
                Dim RT As String = SubStringWithRange(AfterParseString, 0, i - 1)
                AfterParseString = AfterParseString.Substring(i)
                Return RT
            End If
        Next
        ' Text made only of letters is consumed whole.
        Dim sresult As String = AfterParseString
        AfterParseString = ""
        Return sresult
    End Function
    ''' <summary>
    ''' Takes a double-quoted value with no escape handling: "\"abc\" x" gives abc and leaves " x",
    ''' and a missing closing quote is an error.
    ''' </summary>
    Private Function GetString(ByRef AfterParseString As String, ByRef bError As Boolean) As String
        AfterParseString = AfterParseString.Trim()
        If AfterParseString.Count = 0 Then
            bError = True
            Return Nothing
        End If
        If AfterParseString(0) <> """" Then
            bError = True
            Return Nothing
        End If

        AfterParseString = AfterParseString.Remove(0, 1)
        For i = 0 To AfterParseString.Count - 1
            If AfterParseString(i) = """" Then
                ' Two quotes in a row give i = 0 and a range of 0 to -1, which yields an empty
                ' string.
                Dim RT As String = SubStringWithRange(AfterParseString, 0, i - 1)
                AfterParseString = AfterParseString.Substring(i + 1)
                Return RT
            End If
        Next
        bError = True
        Return Nothing
    End Function
    ''' <summary>
    ''' Takes the leading run of digits; a first character that is not a digit is an error, and an
    ''' all-digit remainder is consumed whole.
    ''' </summary>
    Private Function GetDigit(ByRef AfterParseString As String, ByRef bError As Boolean) As String
        AfterParseString = AfterParseString.Trim()
        If AfterParseString.Count = 0 Then
            bError = True
            Return Nothing
        End If
        For i = 0 To AfterParseString.Count - 1
            If Char.IsDigit(AfterParseString(i)) = False Then
                If i = 0 Then
                    bError = True
                    Return Nothing
                End If
                Dim RT As String = SubStringWithRange(AfterParseString, 0, i - 1)
                AfterParseString = AfterParseString.Substring(i)
                Return RT
            End If
        Next
        Dim sresult As String = AfterParseString
        AfterParseString = ""
        Return sresult
    End Function
    ''' <summary>
    ''' LastIndex is inclusive, so passing StartIndex - 1 returns an empty string.
    ''' </summary>
    Private Function SubStringWithRange(Source As String, StartIndex As Integer, LastIndex As Integer)
        Return Source.Substring(StartIndex, LastIndex - StartIndex + 1)
    End Function
    ''' <summary>
    ''' Removes the patterns as well as the values, so AddPattern must be called again before the
    ''' next Parsing.
    ''' </summary>
    Public Sub Clear()
        PatternList.Clear()
        ValueList.Clear()
    End Sub
    Public Sub New()
        PatternList = New List(Of ParserPattern_Enum)
        ValueList = New List(Of Object)
    End Sub
End Class
