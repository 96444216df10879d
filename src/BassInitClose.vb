Imports Un4seen.Bass

''' <summary>BASS is started once when the program starts and freed when it closes.</summary>
Public Class BassInitClose
    ''' <summary>Device 0: no sound output, BASS only decodes for the player and the media server.</summary>
    Public Shared Sub Init()
        Bass.BASS_Init(0, 44100, BASSInit.BASS_DEVICE_DEFAULT, IntPtr.Zero)
    End Sub

    Public Shared Sub Close()
        Bass.BASS_Free()
    End Sub
End Class
