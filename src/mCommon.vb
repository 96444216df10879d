Imports System.IO
Imports System.Resources

Module mCommon
    Public Enum Locale_enum
        English
        Korean
    End Enum

    ''' <summary>
    ''' The program's strings, looked up by key such as "Common.OK".
    ''' </summary>
    Public rm As New ResourceManager("JalreLia.Strings", GetType(mCommon).Assembly)
    Public cConfig As Config
    Public AppPath As String
    Public LocaleInfo As Locale_enum = Locale_enum.English
    Public ABCGroupingLocal As New ABCGrouping_Locale
    Public PlaybackDebugMessage As New List(Of String)

    ''' <summary>
    ''' AppPath is the folder of the user's data, ending with a separator; the config file lives there.
    ''' </summary>
    Public Sub InitSystem()
        AppPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "JalreLia") & Path.DirectorySeparatorChar
        Directory.CreateDirectory(AppPath)
        cConfig = New Config(AppPath & "Config.xml")
        cConfig.Load()
    End Sub

    Public Sub SetError(Message As String, Optional Title As String = "Error", Optional Detail As String = "")
        If Detail <> "" Then Message = Message & vbNewLine & vbNewLine & Detail
        MessageBox.Show(Message, Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    ''' <summary>
    ''' Opens a folder or URL with the desktop's program: Process.Start on Windows; elsewhere xdg-open,
    ''' because Mono's shell execution does not hand the name over.
    ''' </summary>
    Public Sub OpenWithDesktop(Name As String)
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            Process.Start(Name)
        Else
            Process.Start(New ProcessStartInfo("xdg-open", """" & Name & """") With {.UseShellExecute = False})
        End If
    End Sub

    Public Function ResizeImage(Source As Image, DestSize As Size, KeepAspectRatio As Boolean) As Image
        If KeepAspectRatio Then Return New XMLImageLoadAndResize_SUB().ResizeImageWithAspectRatio(Source, DestSize)
        Return New Bitmap(Source, DestSize)
    End Function
End Module
