' Holds a UPnP device description as public fields that XmlSerializer can write: identity strings,
' a list of icons and a list of services. An icon can be built from a file path, from an image
' already in memory plus a URL, or with fixed placeholder values. The decoded image is kept out of
' serialization, so only the icon's metadata fields reach the XML, and the image can be encoded as
' PNG to a stream or a byte array. A service derives its type, id and three URLs from one enum
' value and a UUID.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Web
Imports System.Xml
Imports System.Xml.Serialization

Public Class UPnPDevice


    <Serializable()>
    Public Class icon

        ''' <summary>
        ''' These fields are public and lower-case, so XmlSerializer writes them under the element
        ''' names mimetype, width, height, depth and url.
        ''' </summary>
        Public mimetype As String
        Public width As Integer
        Public height As Integer
        Public depth As Integer
        Public url As String

        ''' <summary>
        ''' Excluded from both binary and XML serialization, so an icon read back from XML holds no
        ''' image; only the path and image constructors fill it.
        ''' </summary>
        <NonSerialized>
        <XmlIgnore()>
        Private IconImage As Image

        ''' <summary>
        ''' Reads the whole file into memory and decodes from that copy, so the file handle is
        ''' closed before decoding starts. The decoded image is copied, as it needs its stream for as
        ''' long as it lives. If the file can't be opened or decoded, WhereToImage is set to Nothing
        ''' rather than throwing.
        ''' </summary>
        Private Sub LoadPicImageByStreamMethod(ImageFilePath As String, ByRef WhereToImage As Image)
            Dim FS As FileStream = Nothing
            Try
                FS = New FileStream(ImageFilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Catch ex As Exception
                WhereToImage = Nothing
                Exit Sub
            End Try
            Dim byteArray(FS.Length) As Byte
            FS.Read(byteArray, 0, byteArray.Length)
            FS.Close()
            Dim MS As New MemoryStream(byteArray)
            Try
                Using Decoded As Image = Image.FromStream(MS, True, True)
                    WhereToImage = New Bitmap(Decoded)
                End Using
            Catch ex As Exception
                WhereToImage = Nothing
            End Try
            MS.Close()
        End Sub

        ''' <summary>
        ''' Returns the text after the first occurrence of [Char], or "" if it is absent. For
        ''' example, name "C:\App\icons\a.png" and [Char] "C:\App" give i = 1, so Remove(0, 1 + 6 -
        ''' 1) drops six characters and leaves "\icons\a.png". A match in the middle also drops
        ''' everything before it.
        ''' </summary>
        Public Function GetAfterString(ByRef name As String, ByRef [Char] As String) As String
            Dim i As Integer = InStr(name, [Char])
            If i = 0 Then
                Return ""
            Else
                Return name.Remove(0, i + [Char].Length - 1)
            End If
        End Function

        ''' <summary>
        ''' Encodes the held image as PNG, matching the "image/png" mimetype the constructors
        ''' assign.
        ''' </summary>
        Public Sub WriteToStream(stream As Stream)
            ' for .NET Framework / Windows apps
            IconImage.Save(stream, ImageFormat.Png)
        End Sub

        ''' <summary>
        ''' ToArray copies the encoded bytes out before the Using block disposes the stream.
        ''' </summary>
        Public Function WriteToByteArray() As Byte()
            ' for .NET Framework / Windows apps
            Using ms As MemoryStream = New MemoryStream()
                IconImage.Save(ms, ImageFormat.Png)
                Return ms.ToArray()
            End Using
        End Function


        ''' <summary>
        ''' A parameterless constructor is what XmlSerializer uses. It fills placeholder metadata
        ''' for a 64x64, 24-bit PNG at "/icons/Default.png" and loads no image.
        ''' </summary>
        Public Sub New()
            mimetype = "image/png"
            width = 64
            height = 64
            depth = 24
            url = "/icons/Default.png"
        End Sub
        Public Sub New(ImageFilepath As String)
            LoadPicImageByStreamMethod(ImageFilepath, IconImage)
            ' When loading fails, every field keeps its type default (Nothing or 0), not the
            ' placeholder values of the parameterless constructor.
            If IconImage Is Nothing Then Exit Sub
            mimetype = "image/png"
            With IconImage
                width = .Width
                height = .Height
            End With
            depth = 24 '이미지의 비트 수입니다
            ' The url is the path with the start-up folder prefix stripped, with forward slashes. For
            ' example, "C:\App\icons\a.png" under "C:\App" gives "/icons/a.png". A path without that
            ' prefix gives "".
            url = GetAfterString(ImageFilepath, Application.StartupPath).Replace("\"c, "/"c)
        End Sub
        ''' <summary>
        ''' Keeps a reference to the caller's image and stores sURL exactly as given, with no
        ''' start-up folder stripping.
        ''' </summary>
        Public Sub New(img As Image, sURL As String)
            IconImage = img
            If IconImage Is Nothing Then Exit Sub
            mimetype = "image/png"
            With IconImage
                width = .Width
                height = .Height
            End With
            depth = 24 '이미지의 비트 수입니다
            url = sURL
        End Sub


    End Class

    <Serializable()>
    Public Class service
        Public Enum ServiceType_Enum
            ConnectionManager
            ContentDirectory
            RenderingControl
            AVTransport
        End Enum

        Public Enum URLType_Enum
            SCPD
            control
            [event]
        End Enum


        ''' <summary>
        ''' Every string is built from the enum member's name. For example, AVTransport with UUID
        ''' "abc" gives serviceType "urn:schemas-upnp-org:service:AVTransport:1", serviceId
        ''' "urn:upnp-org:serviceId:AVTransport" and SCPDURL "/AVTransport/abc/scpd.xml". The
        ''' control and event URLs differ only in the file name. Renaming an enum member changes all
        ''' of these strings.
        ''' </summary>
        Public Sub Add(TypeOfService As ServiceType_Enum, UUID As String)
            serviceType = String.Format("urn:schemas-upnp-org:service:{0}:1", TypeOfService.ToString())
            serviceId = String.Format("urn:upnp-org:serviceId:{0}", TypeOfService.ToString())
            SCPDURL = String.Format("/{0}/{1}/scpd.xml", TypeOfService.ToString(), UUID)
            controlURL = String.Format("/{0}/{1}/control.xml", TypeOfService.ToString(), UUID)
            eventSubURL = String.Format("/{0}/{1}/event.xml", TypeOfService.ToString(), UUID)
        End Sub


        Public serviceType As String
        Public serviceId As String
        Public SCPDURL As String
        Public controlURL As String
        Public eventSubURL As String

        Public Sub New(TypeOfService As ServiceType_Enum, UUID As String)
            Add(TypeOfService, UUID)
        End Sub
        ''' <summary>
        ''' Services made this way hold empty strings rather than Nothing, so string calls on them
        ''' work before the fields are filled.
        ''' </summary>
        Public Sub New()
            serviceType = ""
            serviceId = ""
            SCPDURL = ""
            controlURL = ""
            eventSubURL = ""
        End Sub
    End Class
    ''' <summary>
    ''' When the class is serialized, each of these fields becomes an element of the same name
    ''' inside the device element.
    ''' </summary>
    Public URLBase As String
    Public deviceType As String
    Public friendlyName As String
    Public manufacturer As String
    Public manufacturerURL As String
    Public modelDescription As String
    Public modelName As String
    Public modelURL As String
    Public modelNumber As String
    Public UDN As String
    Public UPC As String
    Public iconList As New List(Of icon)
    Public serviceList As New List(Of service)

End Class
