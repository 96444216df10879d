' Works out which UPnP control action a SOAP request body calls, and turns that action's arguments
' into a typed action object. Parse loads the text into an XmlDocument, then looks for action
' elements one service at a time: ConnectionManager, ContentDirectory, AVTransport and then
' RenderingControl. It stops at the first element name it finds. That element's children are
' passed to DynamicTypeConversion.SetFieldValueFromXMLNodeList to fill a new instance of the
' matching action class, which goes back through the ByRef argument. The returned enum value tells
' the caller which type to cast it to, and no state is kept between calls.
Imports System.Linq
Imports System.Xml
Imports <xmlns:ns="http://schemas.xmlsoap.org/soap/envelope/">
Imports System.Dynamic

''' <summary>
''' The class has no instance members, only the nested enum and the shared Parse function, so
''' callers use it without creating an instance.
''' </summary>
Public Class UPnPSOAPParser
    ''' <summary>
    ''' These are the return codes of Parse. None means empty input, malformed XML or no recognised
    ''' action element. The other members take implicit sequential values, from
    ''' GetCurrentConnectionIDs = 1 to SetMute = 26. Inserting a member in the middle renumbers
    ''' everything after it, which matters wherever these values are stored or compared as integers.
    ''' </summary>
    Enum UPnPAction_Enum
        None = 0
        GetCurrentConnectionIDs
        GetCurrentConnectionInfo
        GetProtocolInfo
        GetCurrentTransportActions
        GetDeviceCapabilities
        GetMediaInfo
        GetTransportInfo
        GetTransportSettings
        SetAVTransportURI
        SetNextAVTransportURI
        Play
        ''' <summary>
        ''' Stop and Next are in brackets because they are Visual Basic keywords. The brackets are
        ''' not part of the name, so UPnPAction_Enum.Stop and UPnPAction_Enum.Next work as written
        ''' below.
        ''' </summary>
        [Stop]
        Pause
        [Next]
        Previous
        Seek
        GetPositionInfo
        Browse
        GetSearchCapabilities
        GetSortCapabilities
        GetSystemUpdateID
        Search

        ''' <summary>
        ''' The blank line above does not affect numbering: GetVolume continues at 23, straight
        ''' after Search at 22.
        ''' </summary>
        GetVolume
        SetVolume
        GetMute
        SetMute
    End Enum

    ''' <summary>
    ''' Returns the detected action and, on a match, assigns the filled action object to
    ''' ParsedResult. When None is returned, ParsedResult is never assigned, so callers must test
    ''' the return value rather than expect a reset. Example: a body containing a u:SetVolume
    ''' element returns SetVolume, with a UPnPRenderingControlActions.SetVolume object filled from
    ''' that element's children.
    ''' </summary>
    Public Shared Function Parse(sContents As String, ByRef ParsedResult As Object) As UPnPAction_Enum
        ' Null and empty strings are rejected before any XML work. Whitespace-only text still
        ' reaches LoadXml and fails there instead.
        If String.IsNullOrEmpty(sContents) Then Return UPnPAction_Enum.None

        Dim xmlDoc As XmlDocument = New XmlDocument()
        ' Clearing the resolver stops the document from fetching external DTDs or entities named
        ' in the request, so parsing uses only the text received.
        xmlDoc.XmlResolver = Nothing
        Try
            xmlDoc.LoadXml(sContents)
        Catch excp As Exception
            ' Debug.Print is compiled only when DEBUG is defined, so other builds return None for
            ' malformed bodies without any output. Any exception from LoadXml, not only
            ' XmlException, takes this path.
            System.Diagnostics.Debug.Print("UPnPSOAPPArser.Psrse로 전달된 sContents 내용이 깨져있음: " + sContents.ToString)
            Return UPnPAction_Enum.None
        End Try

        'ConnectionManager
        Dim NodeListGetCurrentConnectionIDs As XmlNodeList = xmlDoc.GetElementsByTagName("u:GetCurrentConnectionIDs")
        ' GetElementsByTagName matches the qualified name, prefix included. These checks therefore
        ' recognise only actions written with the u: prefix. The same action under another prefix,
        ' such as m:GetCurrentConnectionIDs, fails every test and yields None. The namespace URI
        ' is never compared.
        If NodeListGetCurrentConnectionIDs.Count > 0 Then
            Dim GetCurrentConnectionIDs As UPnPConnectionManagerActions.GetCurrentConnectionIDs = New UPnPConnectionManagerActions.GetCurrentConnectionIDs()
            ' The loop never reaches a second pass, because it returns on the first matching
            ' element in document order. Only the first occurrence of an action element is parsed.
            For Each node As XmlNode In NodeListGetCurrentConnectionIDs
                ' The action element's child nodes are the SOAP in-arguments. Only these children
                ' are handed over, so the action element itself and the envelope around it play no
                ' part in filling the object.
                DynamicTypeConversion.SetFieldValueFromXMLNodeList(GetCurrentConnectionIDs, node.ChildNodes)
                ParsedResult = GetCurrentConnectionIDs
                Return UPnPAction_Enum.GetCurrentConnectionIDs
            Next
        End If

        Dim NodeListGetProtocolInfo As XmlNodeList = xmlDoc.GetElementsByTagName("u:GetProtocolInfo")
        If NodeListGetProtocolInfo.Count > 0 Then
            ' Unlike the other action classes, ProtocolInfo takes a device type in its
            ' constructor. The parser passes UPnPDeviceType_enum.none, and everything set
            ' afterwards comes from the request's children.
            Dim GetProtocolInfo As UPnPConnectionManagerActions.ProtocolInfo = New UPnPConnectionManagerActions.ProtocolInfo(UPnPRootDevice.UPnPDeviceType_enum.none)
            For Each node As XmlNode In NodeListGetProtocolInfo
                DynamicTypeConversion.SetFieldValueFromXMLNodeList(GetProtocolInfo, node.ChildNodes)
                ParsedResult = GetProtocolInfo
                Return UPnPAction_Enum.GetProtocolInfo
            Next
        End If

        Dim NodeListGetCurrentConnectionInfo As XmlNodeList = xmlDoc.GetElementsByTagName("u:GetCurrentConnectionInfo")
        If NodeListGetCurrentConnectionInfo.Count > 0 Then
            Dim GetCurrentConnectionInfo As UPnPConnectionManagerActions.GetCurrentConnectionInfo = New UPnPConnectionManagerActions.GetCurrentConnectionInfo()
            For Each node As XmlNode In NodeListGetCurrentConnectionInfo
                DynamicTypeConversion.SetFieldValueFromXMLNodeList(GetCurrentConnectionInfo, node.ChildNodes)
                ParsedResult = GetCurrentConnectionInfo
                Return UPnPAction_Enum.GetCurrentConnectionInfo
            Next
        End If


        'ContentDirectory
        Dim NodeListGetSearchCapabilities As XmlNodeList = xmlDoc.GetElementsByTagName("u:GetSearchCapabilities")
        ' ContentDirectory checks. Check order matters only when a body holds several action
        ' elements: the earliest check that finds one wins. For example, a body containing both
        ' u:Browse and u:Play is reported as Browse.
        If NodeListGetSearchCapabilities.Count > 0 Then
            Dim GetSearchCapabilities As UPnPContentDirectoryActions.GetSearchCapabilities = New UPnPContentDirectoryActions.GetSearchCapabilities()
            For Each node As XmlNode In NodeListGetSearchCapabilities
                DynamicTypeConversion.SetFieldValueFromXMLNodeList(GetSearchCapabilities, node.ChildNodes)
                ParsedResult = GetSearchCapabilities
                Return UPnPAction_Enum.GetSearchCapabilities
            Next
        End If

        Dim NodeListGetSortCapabilities As XmlNodeList = xmlDoc.GetElementsByTagName("u:GetSortCapabilities")
        If NodeListGetSortCapabilities.Count > 0 Then
            Dim GetSortCapabilities As UPnPContentDirectoryActions.GetSortCapabilities = New UPnPContentDirectoryActions.GetSortCapabilities()
            For Each node As XmlNode In NodeListGetSortCapabilities
                DynamicTypeConversion.SetFieldValueFromXMLNodeList(GetSortCapabilities, node.ChildNodes)
                ParsedResult = GetSortCapabilities
                Return UPnPAction_Enum.GetSortCapabilities
            Next
        End If

        Dim NodeListGetSystemUpdateID As XmlNodeList = xmlDoc.GetElementsByTagName("u:GetSystemUpdateID")
        If NodeListGetSystemUpdateID.Count > 0 Then
            Dim GetSystemUpdateID As UPnPContentDirectoryActions.GetSystemUpdateID = New UPnPContentDirectoryActions.GetSystemUpdateID()
            For Each node As XmlNode In NodeListGetSystemUpdateID
                DynamicTypeConversion.SetFieldValueFromXMLNodeList(GetSystemUpdateID, node.ChildNodes)
                ParsedResult = GetSystemUpdateID
                Return UPnPAction_Enum.GetSystemUpdateID
            Next
        End If


        Dim NodeListBrowse As XmlNodeList = xmlDoc.GetElementsByTagName("u:Browse")
        If NodeListBrowse.Count > 0 Then
            Dim Browse As UPnPContentDirectoryActions.Browse = New UPnPContentDirectoryActions.Browse()
            For Each node As XmlNode In NodeListBrowse
                DynamicTypeConversion.SetFieldValueFromXMLNodeList(Browse, node.ChildNodes)
                ParsedResult = Browse
                Return UPnPAction_Enum.Browse
            Next
        End If

        Dim NodeListSearch As XmlNodeList = xmlDoc.GetElementsByTagName("u:Search")
        ' Matching is on the whole name, so u:Search does not pick up u:GetSearchCapabilities,
        ' u:GetSortCapabilities or any other element whose name merely contains Search.
        If NodeListSearch.Count > 0 Then
            Dim Search As UPnPContentDirectoryActions.Search = New UPnPContentDirectoryActions.Search()
            For Each node As XmlNode In NodeListSearch
                DynamicTypeConversion.SetFieldValueFromXMLNodeList(Search, node.ChildNodes)
                ParsedResult = Search
                Return UPnPAction_Enum.Search
            Next
        End If


        Dim NodeListGetCurrentTransportActions As XmlNodeList = xmlDoc.GetElementsByTagName("u:GetCurrentTransportActions")
        If NodeListGetCurrentTransportActions.Count > 0 Then
            ' From here on, the action object is created inside the loop instead of before it.
            ' Because the loop returns on its first pass, the result is still one object filled
            ' from the first matching element.
            For Each node As XmlNode In NodeListGetCurrentTransportActions
                Dim GetCurrentTransportActions As UPnPAVTransportActions.GetCurrentTransportActions = New UPnPAVTransportActions.GetCurrentTransportActions()
                DynamicTypeConversion.SetFieldValueFromXMLNodeList(GetCurrentTransportActions, node.ChildNodes)
                ParsedResult = GetCurrentTransportActions
                Return UPnPAction_Enum.GetCurrentTransportActions
            Next
        End If

        Dim NodeListGetDeviceCapabilities As XmlNodeList = xmlDoc.GetElementsByTagName("u:GetDeviceCapabilities")
        If NodeListGetDeviceCapabilities.Count > 0 Then
            For Each node As XmlNode In NodeListGetDeviceCapabilities
                Dim GetDeviceCapabilities As UPnPAVTransportActions.GetDeviceCapabilities = New UPnPAVTransportActions.GetDeviceCapabilities()
                DynamicTypeConversion.SetFieldValueFromXMLNodeList(GetDeviceCapabilities, node.ChildNodes)
                ParsedResult = GetDeviceCapabilities
                Return UPnPAction_Enum.GetDeviceCapabilities
            Next
        End If

        Dim NodeListGetPositionInfo As XmlNodeList = xmlDoc.GetElementsByTagName("u:GetPositionInfo")
        If NodeListGetPositionInfo.Count > 0 Then
            For Each node As XmlNode In NodeListGetPositionInfo
                Dim GetPositionInfo As UPnPAVTransportActions.GetPositionInfo = New UPnPAVTransportActions.GetPositionInfo()
                DynamicTypeConversion.SetFieldValueFromXMLNodeList(GetPositionInfo, node.ChildNodes)
                ParsedResult = GetPositionInfo
                Return UPnPAction_Enum.GetPositionInfo
            Next
        End If


        Dim NodeListGetTransportInfo As XmlNodeList = xmlDoc.GetElementsByTagName("u:GetTransportInfo")
        If NodeListGetTransportInfo.Count > 0 Then
            For Each node As XmlNode In NodeListGetTransportInfo
                Dim GetTransportInfo As UPnPAVTransportActions.GetTransportInfo = New UPnPAVTransportActions.GetTransportInfo()
                DynamicTypeConversion.SetFieldValueFromXMLNodeList(GetTransportInfo, node.ChildNodes)
                ParsedResult = GetTransportInfo
                Return UPnPAction_Enum.GetTransportInfo
            Next
        End If

        Dim NodeListGetDeviceCapabilities2 As XmlNodeList = xmlDoc.GetElementsByTagName("u:GetDeviceCapabilities")
        If NodeListGetDeviceCapabilities2.Count > 0 Then
            For Each node As XmlNode In NodeListGetDeviceCapabilities2
                Dim GetDeviceCapabilities As UPnPAVTransportActions.GetDeviceCapabilities = New UPnPAVTransportActions.GetDeviceCapabilities()
                DynamicTypeConversion.SetFieldValueFromXMLNodeList(GetDeviceCapabilities, node.ChildNodes)
                ParsedResult = GetDeviceCapabilities
                Return UPnPAction_Enum.GetDeviceCapabilities
            Next
        End If

        Dim NodeListGetMediaInfo As XmlNodeList = xmlDoc.GetElementsByTagName("u:GetMediaInfo")
        If NodeListGetMediaInfo.Count > 0 Then
            For Each node As XmlNode In NodeListGetMediaInfo
                Dim GetMediaInfo As UPnPAVTransportActions.GetMediaInfo = New UPnPAVTransportActions.GetMediaInfo()
                DynamicTypeConversion.SetFieldValueFromXMLNodeList(GetMediaInfo, node.ChildNodes)
                ParsedResult = GetMediaInfo
                Return UPnPAction_Enum.GetMediaInfo
            Next
        End If

        Dim NodeListGetTransportSettings As XmlNodeList = xmlDoc.GetElementsByTagName("u:GetTransportSettings")
        If NodeListGetTransportSettings.Count > 0 Then
            For Each node As XmlNode In NodeListGetTransportSettings
                Dim GetTransportSettings As UPnPAVTransportActions.GetTransportSettings = New UPnPAVTransportActions.GetTransportSettings()
                DynamicTypeConversion.SetFieldValueFromXMLNodeList(GetTransportSettings, node.ChildNodes)
                ParsedResult = GetTransportSettings
                Return UPnPAction_Enum.GetTransportSettings
            Next
        End If


        Dim NodeListNext As XmlNodeList = xmlDoc.GetElementsByTagName("u:Next")
        If NodeListNext.Count > 0 Then
            For Each node As XmlNode In NodeListNext
                ' The My prefix keeps the local name from clashing with the Next keyword that
                ' closes this same loop.
                Dim MyNext As UPnPAVTransportActions.Next = New UPnPAVTransportActions.Next()
                DynamicTypeConversion.SetFieldValueFromXMLNodeList(MyNext, node.ChildNodes)
                ParsedResult = MyNext
                Return UPnPAction_Enum.Next
            Next
        End If


        Dim NodeListPause As XmlNodeList = xmlDoc.GetElementsByTagName("u:Pause")
        If NodeListPause.Count > 0 Then
            For Each node As XmlNode In NodeListPause
                ' Same pattern as the other branches: only the first u:Pause element is read, and
                ' any arguments it carries are mapped onto the new Pause object.
                Dim Mypause As UPnPAVTransportActions.Pause = New UPnPAVTransportActions.Pause()
                DynamicTypeConversion.SetFieldValueFromXMLNodeList(Mypause, node.ChildNodes)
                ParsedResult = Mypause
                Return UPnPAction_Enum.Pause
            Next
        End If


        Dim NodeListPlay As XmlNodeList = xmlDoc.GetElementsByTagName("u:Play")
        If NodeListPlay.Count > 0 Then
            For Each node As XmlNode In NodeListPlay
                Dim MyPlay As UPnPAVTransportActions.Play = New UPnPAVTransportActions.Play()
                DynamicTypeConversion.SetFieldValueFromXMLNodeList(MyPlay, node.ChildNodes)
                ParsedResult = MyPlay
                Return UPnPAction_Enum.Play
            Next
        End If


        Dim NodeListPrevious As XmlNodeList = xmlDoc.GetElementsByTagName("u:Previous")
        If NodeListPrevious.Count > 0 Then
            For Each node As XmlNode In NodeListPrevious
                Dim Previous As UPnPAVTransportActions.Previous = New UPnPAVTransportActions.Previous()
                DynamicTypeConversion.SetFieldValueFromXMLNodeList(Previous, node.ChildNodes)
                ParsedResult = Previous
                Return UPnPAction_Enum.Previous
            Next
        End If


        ' Seek has a name distinct from every other action checked, so where it sits in the order
        ' only matters for bodies holding more than one action element.
        Dim NodeListSeek As XmlNodeList = xmlDoc.GetElementsByTagName("u:Seek")
        If NodeListSeek.Count > 0 Then
            For Each node As XmlNode In NodeListSeek
                Dim Seek As UPnPAVTransportActions.Seek = New UPnPAVTransportActions.Seek()
                DynamicTypeConversion.SetFieldValueFromXMLNodeList(Seek, node.ChildNodes)
                ParsedResult = Seek
                Return UPnPAction_Enum.Seek
            Next
        End If


        Dim NodeListSetAVTransportURI As XmlNodeList = xmlDoc.GetElementsByTagName("u:SetAVTransportURI")
        If NodeListSetAVTransportURI.Count > 0 Then
            For Each node As XmlNode In NodeListSetAVTransportURI
                Dim SetAVTransportURI As UPnPAVTransportActions.SetAVTransportURI = New UPnPAVTransportActions.SetAVTransportURI()
                DynamicTypeConversion.SetFieldValueFromXMLNodeList(SetAVTransportURI, node.ChildNodes)
                ParsedResult = SetAVTransportURI
                Return UPnPAction_Enum.SetAVTransportURI
            Next
        End If


        ' u:SetNextAVTransportURI and u:SetAVTransportURI are different names under exact
        ' matching. Testing SetAVTransportURI first therefore never captures a
        ' SetNextAVTransportURI request.
        Dim NodeListSetNextAVTransportURI As XmlNodeList = xmlDoc.GetElementsByTagName("u:SetNextAVTransportURI")
        If NodeListSetNextAVTransportURI.Count > 0 Then
            For Each node As XmlNode In NodeListSetNextAVTransportURI
                Dim SetNextAVTransportURI As UPnPAVTransportActions.SetNextAVTransportURI = New UPnPAVTransportActions.SetNextAVTransportURI()
                DynamicTypeConversion.SetFieldValueFromXMLNodeList(SetNextAVTransportURI, node.ChildNodes)
                ParsedResult = SetNextAVTransportURI
                Return UPnPAction_Enum.SetNextAVTransportURI
            Next
        End If


        Dim NodeListStop As XmlNodeList = xmlDoc.GetElementsByTagName("u:Stop")
        If NodeListStop.Count > 0 Then
            For Each node As XmlNode In NodeListStop
                ' MyStop avoids the Stop keyword as a local name. The enum member below still
                ' needs the brackets declared on it.
                Dim MyStop As UPnPAVTransportActions.Stop = New UPnPAVTransportActions.Stop()
                DynamicTypeConversion.SetFieldValueFromXMLNodeList(MyStop, node.ChildNodes)
                ParsedResult = MyStop
                Return UPnPAction_Enum.Stop
            Next
        End If


        ' RenderingControl
        Dim NodeListGetVolume As XmlNodeList = xmlDoc.GetElementsByTagName("u:GetVolume")
        ' RenderingControl actions are checked last. A body that also contains any action element
        ' tested above is reported as that earlier action instead.
        If NodeListGetVolume.Count > 0 Then
            For Each node As XmlNode In NodeListGetVolume
                Dim GetVolume As UPnPRenderingControlActions.GetVolume = New UPnPRenderingControlActions.GetVolume()
                DynamicTypeConversion.SetFieldValueFromXMLNodeList(GetVolume, node.ChildNodes)
                ParsedResult = GetVolume
                Return UPnPAction_Enum.GetVolume
            Next
        End If

        Dim NodeListSetVolume As XmlNodeList = xmlDoc.GetElementsByTagName("u:SetVolume")
        If NodeListSetVolume.Count > 0 Then
            For Each node As XmlNode In NodeListSetVolume
                Dim SetVolume As UPnPRenderingControlActions.SetVolume = New UPnPRenderingControlActions.SetVolume()
                DynamicTypeConversion.SetFieldValueFromXMLNodeList(SetVolume, node.ChildNodes)
                ParsedResult = SetVolume
                Return UPnPAction_Enum.SetVolume
            Next
        End If

        ' GetMute and SetMute follow the same first-element rule. A body with both elements is
        ' reported as GetMute, because that check runs first.
        Dim NodeListGetMute As XmlNodeList = xmlDoc.GetElementsByTagName("u:GetMute")
        If NodeListGetMute.Count > 0 Then
            For Each node As XmlNode In NodeListGetMute
                Dim GetMute As UPnPRenderingControlActions.GetMute = New UPnPRenderingControlActions.GetMute()
                DynamicTypeConversion.SetFieldValueFromXMLNodeList(GetMute, node.ChildNodes)
                ParsedResult = GetMute
                Return UPnPAction_Enum.GetMute
            Next
        End If

        Dim NodeListSetMute As XmlNodeList = xmlDoc.GetElementsByTagName("u:SetMute")
        If NodeListSetMute.Count > 0 Then
            For Each node As XmlNode In NodeListSetMute
                Dim SetMute As UPnPRenderingControlActions.SetMute = New UPnPRenderingControlActions.SetMute()
                DynamicTypeConversion.SetFieldValueFromXMLNodeList(SetMute, node.ChildNodes)
                ParsedResult = SetMute
                Return UPnPAction_Enum.SetMute
            Next
        End If


        ' Reached when the XML is well formed but contains none of the recognised u:-prefixed
        ' action names. ParsedResult keeps whatever value the caller passed in.
        Return UPnPAction_Enum.None
    End Function

End Class
