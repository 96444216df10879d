Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' The program's setup. Its Values are kept as XML in the user's application data folder;
''' InitSystem reads them back at start, and Save writes them.
''' </summary>
Public Class Config
    Public Enum SoundOutputEnum
        DirectSoundLongBuffer
        WasapiExclusive
        LocalNetwork
    End Enum
    Public Enum DSDPlaybackMethodEnum
        DoP
        DSDtoPCM
    End Enum

    Public Class ConfigValues_type
        Public SoundOutput As SoundOutputEnum = SoundOutputEnum.DirectSoundLongBuffer
        Public DSDPlaybackMethod As DSDPlaybackMethodEnum = DSDPlaybackMethodEnum.DoP
        Public EnableMediaRenderer As Boolean = False
        Public EnableMediaServer As Boolean = False
        Public MediaRender_Port As UInt32 = 0
        Public MediaServer_Port As UInt32 = 0
        Public MediaRender_UUID As String = Guid.NewGuid().ToString()
        Public MediaServer_UUID As String = Guid.NewGuid().ToString()
        Public RepeatState As Integer = 0
        ''' <summary>
        ''' The address the UPnP servers bind and advertise; empty for the host's first IPv4 address.
        ''' </summary>
        Public UPnPServerAddress As String = ""
        ''' <summary>
        ''' Where SSDP announcements and searches go. A unicast address such as 127.0.0.1 keeps SSDP
        ''' on this machine.
        ''' </summary>
        Public SSDPMulticastAddress As String = "239.255.255.250"
    End Class

    Public Values As New ConfigValues_type
    Public ReadOnly ConfigFilename As String

    Public Sub New(Filename As String)
        ConfigFilename = Filename
    End Sub

    ''' <summary>
    ''' A missing or unreadable file leaves the defaults in place.
    ''' </summary>
    Public Sub Load()
        If File.Exists(ConfigFilename) = False Then Exit Sub
        Try
            Using fs As New FileStream(ConfigFilename, FileMode.Open, FileAccess.Read)
                Values = CType(New XmlSerializer(GetType(ConfigValues_type)).Deserialize(fs), ConfigValues_type)
            End Using
        Catch ex As Exception
            Debug.Print("Config.Load error:{0}", ex.Message)
        End Try
    End Sub

    Public Sub Save()
        Directory.CreateDirectory(Path.GetDirectoryName(ConfigFilename))
        Using fs As New FileStream(ConfigFilename, FileMode.Create, FileAccess.Write)
            Dim xs As New XmlSerializer(GetType(ConfigValues_type))
            xs.Serialize(fs, Values)
        End Using
    End Sub
End Class
