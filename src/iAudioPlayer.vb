''' <summary>
''' What frmMain drives: the local player (AudioPlayerDirectSound_Streamming) or the network one
''' (AudioPlayerUPnPController).
''' </summary>
Public Interface iAudioPlayer
    ''' <summary>
    ''' What raises each event, and when, is left to the players that implement this interface.
    ''' </summary>
    Event PreLoadPlayStart()
    Event PreLoadRequest()
    Event SongEnd(NextSongFilename As String)
    Event FatalError(Message As String)

    Property CUrrentPosition As Double
    ReadOnly Property Duration As Double
    ''' <summary>
    ''' There are three ways to name what to play: a file with a start time and duration, a
    ''' DIDL-Lite item, or a URI with its audio file type.
    ''' </summary>
    Sub Open(Filename As String, StartTime As Double, DurationTime As Double)
    Sub Open(TrackInfo As UPnPDIDL_Lite.ContainerItem)
    Sub Open(URI As Uri, AudioFileType As UPnPCommon.AudioFilenameExtension_Enum)
    Sub PauseAudio()
    Sub PlayAudio()
    Sub StopAudio()
    Function NetworkCheckLive() As Boolean
    Sub NetworkSendAlbumnInfo(ImageFilename As String, Artist As String, Title As String, SongTitle As String)
    Sub SetNetworkDevice(ByRef UPnPRender As UPnPRootDevice, HttpServerPrefix As String)
    ReadOnly Property CanPreLoad As Boolean
    ''' <summary>
    ''' PreLoad takes the same three forms as Open.
    ''' </summary>
    Sub PreLoad(filename As String, StartTime As Double, DurationTime As Double)
    Sub PreLoad(TrackInfo As UPnPDIDL_Lite.ContainerItem)
    Sub PreLoad(URI As Uri, AudioFileType As UPnPCommon.AudioFilenameExtension_Enum)
    Sub CancelPreLoad()
    ReadOnly Property PreLoadFilename As String
    ReadOnly Property Playing As Boolean
    ReadOnly Property Stopped As Boolean
    ReadOnly Property Paused As Boolean
    ReadOnly Property State As AudioStateFlags
    ReadOnly Property PlayFileFormattedString As String
    ReadOnly Property TypeOfPlayer As TypeOfAudioPlayer
    ReadOnly Property canMemoryPlay As Boolean
    Sub Closing()
    ReadOnly Property GetCurrentPlayingFilename As String
End Interface

''' <summary>
''' Stopped is fixed at zero, so Running, Paused and TRANSITIONING take 1, 2 and 3, and a default
''' AudioStateFlags value reads as Stopped.
''' </summary>
Public Enum AudioStateFlags
    Stopped = 0
    Running
    Paused
    TRANSITIONING
End Enum

''' <summary>
''' With no explicit values, DirectSound is 0 and UPnPNetwork is 1.
''' </summary>
Public Enum TypeOfAudioPlayer
    DirectSound
    UPnPNetwork
End Enum
