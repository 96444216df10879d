''' <summary>
''' Holds only nested types, so callers name them through this class, for example
''' UPnPAVTransportActions.Play.
''' </summary>
Public Class UPnPAVTransportActions
    ''' <summary>
    ''' The members' ToString names are the strings sent to controllers, so renaming a member
    ''' changes the value on the wire.
    ''' </summary>
    Public Enum CurrentPlayMode_Enum
        NORMAL
        SHUFFLE
        REPEAT_ONE
        REPEAT_ALL
        RANDOM
        DIRECT_1
        INTRO
    End Enum

    ''' <summary>
    ''' Its members are turned into strings with ToString in GetTransportInfo, so these names are
    ''' what controllers read.
    ''' </summary>
    Public Enum TransportState_Enum
        STOPPED
        PLAYING
        TRANSITIONING
        PAUSED_PLAYBACK
        PAUSED_RECORDING
        RECORDING
        NO_MEDIA_PRESENT
    End Enum

    Public Enum TransportStatus_enum
        OK
        ERROR_OCCURRED
    End Enum

    ''' <summary>
    ''' Has no constructor, so the field initializers supply every value.
    ''' </summary>
    Public Class GetCurrentTransportActions
        Public InstanceID As Integer = 0
        'A comma-separated list of AVTransport actions (e.g., Play, Stop, Pause, etc.) that can currently be invoked on the AVTransport. 
        'This list may change with actions list due to invocation of actions with state changing effects and with the passage of time.
        Public Actions As String = "Play,Pause,Stop,Seek,Next,Previous" 'out Actions
    End Class

    Public Class GetDeviceCapabilities
        Public InstanceID As Integer = 0 'in
        Public PlayMedia As String = "NONE,NETWORK,HDD,CD-DA,UNKNOWN"
        Public RecMedia As String = "NOT_IMPLEMENTED"
        Public RecQualityModes As String = "NOT_IMPLEMENTED"
        'PossibleRecordQualityModes	'out Comma-separated list of RecordQualityModes that can be passed as a "desired" argument in SetQualityModes Action. 
    End Class

    Public Class GetMediaInfo
        Public InstanceID As Integer 'in

        Public NrTracks As Integer 'out
        Public MediaDuration As String 'out string in the form HH:MM:SS[.F+] or "NOT_IMPLEMENTED"
        Public CurrentURI As String 'out string identical to the res element of the current CDS object
        Public CurrentURIMetaData As String 'out string identical to the res element of the current CDS object

        Public NextURI As String 'out string identical to the res element of the next CDS object
        Public NextURIMetaData As String 'out string identical to the res element of the next CDS object
        Public PlayMedium As String ' NONE,NETWORK,NOT_IMPLEMENTED
        Public RecordMedium As String 'NOT_IMPLEMENTED
        Public WriteStatus As String 'out always NOT_IMPLEMENTED
        Private Sub init()
            InstanceID = 0
            NrTracks = 0
            MediaDuration = "0:00:00"
            CurrentURI = "http://127.0.0.1/fail"
            CurrentURIMetaData = ""
            NextURI = "NOT_IMPLEMENTED"
            NextURIMetaData = "NOT_IMPLEMENTED"
            PlayMedium = "NONE"
            RecordMedium = "NOT_IMPLEMENTED"
            WriteStatus = "NOT_IMPLEMENTED"
        End Sub
        Public Sub New(ByVal ID As Integer, ByVal Duration As Double, ByVal Metadata As String)
            ' init must run first so the arguments below overwrite its defaults. NrTracks,
            ' CurrentURI and the Next fields keep their init values because this constructor takes
            ' nothing for them.
            Call init()
            InstanceID = ID
            ' Duration arrives as a Double and is stored only in its text form.
            MediaDuration = UPnPCommon.GetHHMMSS(Duration)
            CurrentURIMetaData = Metadata
        End Sub
        Public Sub New()
            Call init()
        End Sub

    End Class

    Public Class GetPositionInfo
        Public InstanceID As Integer

        Public Track As Integer
        Public TrackDuration As String
        Public TrackMetaData As String
        Public TrackURI As String
        Public RelTime As String
        Public AbsTime As String
        Public RelCount As Integer
        Public AbsCount As Integer
        ''' <summary>
        ''' Private, so it is reached only through the two constructors, and each calls it before
        ''' assigning anything.
        ''' </summary>
        Private Sub InitData()
            InstanceID = 0
            Track = 0
            TrackDuration = "0:00:00"
            TrackMetaData = ""
            RelTime = "0:00:00"
            TrackURI = "http://127.0.0.1/fail"
            AbsTime = "NOT_IMPLEMENTED"
            ' Neither constructor assigns RelCount or AbsCount, so both always leave InitData as
            ' Integer.MaxValue (2147483647).
            RelCount = Integer.MaxValue
            AbsCount = Integer.MaxValue
        End Sub
        Public Sub New(ByVal ID As Integer, ByVal trackNo As Integer, ByVal trackURI As String, ByVal Duration As Double, ByVal Metadata As String, ByVal relTime As Double)
            ' InitData comes first so that the passed values replace its defaults. AbsTime stays
            ' "NOT_IMPLEMENTED".
            Call InitData()
            InstanceID = ID
            Track = trackNo
            Me.TrackURI = trackURI
            TrackDuration = UPnPCommon.GetHHMMSS(Duration)
            TrackMetaData = Metadata
            Me.RelTime = UPnPCommon.GetHHMMSS(relTime)
        End Sub
        Public Sub New()
            Call InitData()
        End Sub

    End Class

    Public Class GetTransportInfo
        Public InstanceID As Integer 'in  Value (default = 0)

        Public CurrentTransportState As String 'out ENUM, see section 2.2.1 STOPPED,PLAYING,TRANSITIONING, PAUSED_PLAYBACK, PAUSED_RECORDING, RECORDING, NO_MEDIA_PRESENT
        Public CurrentTransportStatus As String 'out ENUM, see section 2.2.2 OK,ERROR_OCCURRED 
        Public CurrentSpeed As String '1
        Public Sub New(ByVal ID As Integer, ByVal TransportState As TransportState_Enum)
            ' Every instance built here reports status OK and speed "1", whatever state is passed.
            InstanceID = ID 'in  Value (default = 0)

            CurrentTransportState = TransportState.ToString 'out ENUM, see section 2.2.1 STOPPED,PLAYING,TRANSITIONING, PAUSED_PLAYBACK, PAUSED_RECORDING, RECORDING, NO_MEDIA_PRESENT
            CurrentTransportStatus = TransportStatus_enum.OK.ToString 'out ENUM, see section 2.2.2 OK,ERROR_OCCURRED 
            CurrentSpeed = "1"
        End Sub
        Public Sub New()
            ' With no arguments the reply describes a stopped transport.
            InstanceID = 0 'in  Value (default = 0)

            CurrentTransportState = TransportState_Enum.STOPPED.ToString 'out ENUM, see section 2.2.1 STOPPED,PLAYING,TRANSITIONING, PAUSED_PLAYBACK, PAUSED_RECORDING, RECORDING, NO_MEDIA_PRESENT
            CurrentTransportStatus = TransportStatus_enum.OK.ToString 'out ENUM, see section 2.2.2 OK,ERROR_OCCURRED 
            CurrentSpeed = "1"
        End Sub
    End Class

    Public Class GetTransportSettings
        Public InstanceID As Integer 'in
        Public PlayMode As String 'out see Section 2.2.3  NORMAL,SHUFFLE,REPEAT_ONE,REPEAT_ALL,RANDOM,DIRECT_1,INTRO
        Public RecQualityMode As String 'out see Section 2.2.6 always "NOT_IMPLEMENTED".

        ''' <summary>
        ''' RecQualityMode is "NOT_IMPLEMENTED" from both constructors.
        ''' </summary>
        Public Sub New(ByVal ID As Integer, ByVal playMode As CurrentPlayMode_Enum)
            InstanceID = ID
            Me.PlayMode = playMode.ToString 'out see Section 2.2.3  NORMAL,SHUFFLE,REPEAT_ONE,REPEAT_ALL,RANDOM,DIRECT_1,INTRO
            RecQualityMode = "NOT_IMPLEMENTED" 'out see Section 2.2.6 always "NOT_IMPLEMENTED".
        End Sub
        Public Sub New()
            InstanceID = 0 'in
            PlayMode = CurrentPlayMode_Enum.NORMAL.ToString 'out see Section 2.2.3  NORMAL,SHUFFLE,REPEAT_ONE,REPEAT_ALL,RANDOM,DIRECT_1,INTRO
            RecQualityMode = "NOT_IMPLEMENTED" 'out see Section 2.2.6 always "NOT_IMPLEMENTED".
        End Sub
    End Class

    Public Class SetAVTransportURI
        Public InstanceID As Integer 'in
        Public CurrentURI As String 'in string A URI for the resource
        Public CurrentURIMetaData As String 'in string
        ''' <summary>
        ''' Fields start as empty strings rather than Nothing, so reading them before they are
        ''' filled gives "".
        ''' </summary>
        Public Sub New()
            InstanceID = 0
            CurrentURI = ""
            CurrentURIMetaData = ""
        End Sub
    End Class

    Public Class SetNextAVTransportURI
        Public InstanceID As Integer 'in ui4 Value = 0.
        Public NextURI As String 'in string
        Public NextURIMetaData As String 'in string res element of the next object to be rendered

        Public Sub New()
            InstanceID = 0
            NextURI = ""
            NextURIMetaData = ""
        End Sub
    End Class

    ''' <summary>
    ''' The brackets are needed because Next is a Visual Basic keyword. The class is still named
    ''' Next.
    ''' </summary>
    Public Class [Next]
        'Advances the current track to the immediate next track according to the 'CurrentPlayMode' and current position in the current track.
        Public InstanceID As Integer 'in  ui4 Value = 0.
        Public Sub New()
            InstanceID = 0 'ui4 Value = 0.
        End Sub
    End Class


    Public Class Pause
        Public InstanceID As Integer 'ui4 Value = 0.
        Public Sub New()
            InstanceID = 0 'ui4 Value = 0.
        End Sub
    End Class

    Public Class Play
        'Playback of the current track. 
        Public InstanceID As Integer 'in ui4 Value = 0.
        Public Speed As String 'in string	Value = 1.

        Public Sub New()
            InstanceID = 0 'in ui4 Value = 0.
            Speed = ""	'in string	Value = 1.
        End Sub
    End Class


    ''' <summary>
    ''' Stop is a Visual Basic keyword, so the name must stay bracketed.
    ''' </summary>
    Public Class [Stop]
        Public InstanceID As Integer 'ui4 Value = 0.
        Public Sub New()
            InstanceID = 0 'ui4 Value = 0.
        End Sub
    End Class


    Public Class Previous
        Public InstanceID As Integer 'ui4 Value = 0.
        Public Sub New()
            InstanceID = 0 'ui4 Value = 0.
        End Sub
    End Class


    Public Class Seek
        'Stops the current track (if applicable) and moves to the beginning of the specified location in the specified track.
        '(e.g., REL_TIME, TRACK_NR, SECTION, etc.) and the specified position relative to that unit are applied. 
        Public InstanceID As Integer 'in ui4 Value = 0.
        Public Unit As String 'in string
        Public Target As String 'in string	ABS_TIME, REL_TIME, ABS_COUNT, REL_COUNT, TRACK_NR, CHANNEL_FREQ, TAPE-INDEX, FRAME

        Public Sub New()
            InstanceID = 0 'in ui4 Value = 0.
            Unit = ""	'in string
            Target = ""	'in string	ABS_TIME, REL_TIME, ABS_COUNT, REL_COUNT, TRACK_NR, CHANNEL_FREQ, TAPE-INDEX, FRAME
        End Sub
    End Class


    Public Class SetPlayMode
        Public InstanceID As Integer 'ui4 Value = 0.
        Public NewPlayMode As String 'NORMAL,SHUFFLE,REPEAT_ONE,REPEAT_ALL,RANDOM,DIRECT_1,INTRO,REPEAT_ALL,REPEAT_ONE,RANDOM,DIRECT_1,INTRO i.e. "NORMAL", "REPEAT_ONE", etc.
        Public Sub New()
            InstanceID = 0 'ui4 Value = 0.
            ' The default comes from the enum name, so it stays in step with
            ' CurrentPlayMode_Enum.NORMAL.
            NewPlayMode = CurrentPlayMode_Enum.NORMAL.ToString 'NORMAL,SHUFFLE,REPEAT_ONE,REPEAT_ALL,RANDOM,DIRECT_1,INTRO,REPEAT_ALL,REPEAT_ONE,RANDOM,DIRECT_1,INTRO i.e. "NORMAL", "REPEAT_ONE", etc.
        End Sub
    End Class

End Class
