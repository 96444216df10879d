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
End Module
