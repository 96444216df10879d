' Holds frmMain's deferred-job codes for work passed between threads, its repeat modes, and a
' delegate for reporting fatal errors.
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private Delegate Sub AudioPlayer_FatalErrorDelegate(ByVal ErrorMsg As String)

    Private Enum DelayedThreadJobEnum
        None = 0
        ListViewMarkerUpdate
        StopAudio
        PlayAudioNextSong
        FatalError
        MediaRenderer_UpdateSongInfo
        MediaRenderer_StopAudio
        MediaRenderer_PlayAudio
        MediaRenderer_PauseAudio
        MediaRenderer_FatalError
    End Enum

    ''' <summary>
    ''' 오디오 플레이어 연주 반복에 대하여
    ''' </summary>
    Public Enum RepeatEnum
        ''' <summary>
        ''' RepeatStart and RepeatEnd reuse the values of NoRepeat and Shuffle, so they mark the
        ''' valid range 0 to 3.
        ''' </summary>
        RepeatStart = 0
        NoRepeat = 0
        RepeatOneSong = 1
        RepeatAll = 2
        Shuffle = 3
        RepeatEnd = 3
    End Enum

End Class
