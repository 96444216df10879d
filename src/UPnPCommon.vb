Imports System.Net
Imports System.Reflection
Imports System.Threading
Imports System.Web.Script.Serialization

Public Module UPnPCommon
    ''' <summary>
    ''' The audio file types that the players open, by file extension.
    ''' </summary>
    Public Enum AudioFilenameExtension_Enum
        WAV
        FLAC
        MP3
        AAC
        M4A
        APE
        DSF
        DFF
    End Enum

    ''' <summary>
    ''' The HTTP server waits on these while frmMain carries out a Play, Stop or Pause that a control
    ''' point asked for; the error message is empty when the command succeeded.
    ''' </summary>
    Public PlayControl_WaitHandle As New ManualResetEvent(False)
    Public StopControl_WaitHandle As New ManualResetEvent(False)
    Public PauseControl_WaitHandle As New ManualResetEvent(False)
    Public PlayControl_ErrorMessage As String = ""
    Public StopControl_ErrorMessage As String = ""
    Public PauseControl_ErrorMessage As String = ""

    ''' <summary>
    ''' The address the HTTP servers bind and SSDP joins on: the configured one, else the host's
    ''' first IPv4 address.
    ''' </summary>
    Public Function MyIP() As IPAddress
        Return IPAddress.Parse(New UPnPBaseServer().GetIPv4Address())
    End Function

    ''' <summary>
    ''' Seconds as H:MM:SS, e.g. 3725.6 gives "1:02:05".
    ''' </summary>
    Public Function GetHHMMSS(Seconds As Double) As String
        If Seconds < 0 Then Seconds = 0
        Dim t As Long = CLng(Math.Floor(Seconds))
        Return String.Format("{0}:{1:00}:{2:00}", t \ 3600, (t \ 60) Mod 60, t Mod 60)
    End Function

    Private Function GetMimeType(FileExtension As String) As String
        Select Case FileExtension.ToUpper
            Case "WAV" : Return "audio/wav"
            Case "FLAC" : Return "audio/flac"
            Case "MP3" : Return "audio/mpeg"
            Case "AAC" : Return "audio/aac"
            Case "M4A" : Return "audio/mp4"
            Case "APE" : Return "audio/x-ape"
            Case "DSF" : Return "audio/x-dsf"
            Case "DFF" : Return "audio/x-dff"
            Case Else : Return "application/octet-stream"
        End Select
    End Function

    Public Function GetProtocolInfo(FileExtension As String) As String
        Return String.Format("http-get:*:{0}:*", GetMimeType(FileExtension))
    End Function

    Public Function GetAllSupportedProtocolInfo() As String
        Return String.Join(",", [Enum].GetNames(GetType(AudioFilenameExtension_Enum)).Select(Function(ext) GetProtocolInfo(ext)))
    End Function

    Public Function GetnewGuidString() As String
        Return Guid.NewGuid.ToString
    End Function

    Public Function XmlEscape(Value As String) As String
        If Value Is Nothing Then Return ""
        Return System.Security.SecurityElement.Escape(Value)
    End Function

    Public Function SerializeStringJSON(Value As Object) As String
        Return New JavaScriptSerializer().Serialize(Value)
    End Function

    Public Function DeSerializeStringJSON(Of T)(ByRef Target As T, Json As String) As Boolean
        Try
            Target = New JavaScriptSerializer().Deserialize(Of T)(Json)
            Return True
        Catch ex As Exception
            Debug.Print("DeSerializeStringJSON error:{0}", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Public field name to its value as text; enums give their names, Nothing gives "".
    ''' </summary>
    Public Function getAllValues(Values As Object) As Dictionary(Of String, String)
        Dim rt As New Dictionary(Of String, String)
        For Each fi As FieldInfo In Values.GetType.GetFields
            rt.Add(fi.Name, If(fi.GetValue(Values)?.ToString, ""))
        Next
        Return rt
    End Function

    ''' <summary>
    ''' The fields of NewValues whose text differs from OldValues; all of them when OldValues is Nothing.
    ''' </summary>
    Public Function getDifferenceValues(OldValues As Object, NewValues As Object) As Dictionary(Of String, String)
        Dim rt As Dictionary(Of String, String) = getAllValues(NewValues)
        If OldValues Is Nothing Then Return rt
        Dim old As Dictionary(Of String, String) = getAllValues(OldValues)
        For Each key In rt.Keys.ToList
            If old(key) = rt(key) Then rt.Remove(key)
        Next
        Return rt
    End Function
End Module
