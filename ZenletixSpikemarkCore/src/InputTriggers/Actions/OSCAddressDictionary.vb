Namespace InputTriggers.Actions
    ''' <summary>
    ''' The OSC addresses the input trigger answers, as anchored regular expressions matched against
    ''' the whole address. The actions read the values from fixed address containers:
    ''' /cue/{cue}/..., /playback/{playback}/..., /cue/{cue}/playback/{playback}/step/{step}/...,
    ''' .../step/{step}/motor/{motor}/..., /motor/{motor}/... and /motor/{motor}/spike/{spike}/...
    ''' A read and a set action share one pattern; the arguments tell them apart.
    ''' </summary>
    Public Class OSCAddressDictionary

        ''' <summary>
        ''' One path segment: one or more characters other than a slash. An empty segment such as
        ''' "/cue//go" never matches, and no name can hold a slash.
        ''' </summary>
        Private Const NAME As String = "[^/]+"
        ''' <summary>
        ''' Only the root containers carry the "^" anchor. Every longer pattern is built on one of
        ''' them and inherits it, so nothing may come before "/cue".
        ''' </summary>
        Private Const CUE As String = "^/cue/" & NAME
        Private Const PLAYBACK As String = "^/playback/" & NAME
        ''' <summary>
        ''' Matches the prefix "/cue/Act1/playback/2/step/3", with the cue, playback and step names
        ''' in segments two, four and six.
        ''' </summary>
        Private Const SEQUENCE_STEP As String = CUE & "/playback/" & NAME & "/step/" & NAME
        Private Const MOTOR_MOVE As String = SEQUENCE_STEP & "/motor/" & NAME
        Private Const MOTOR As String = "^/motor/" & NAME
        Private Const MOTOR_SPIKE As String = MOTOR & "/spike/" & NAME

        ' Stop everything
        Public Const STOP_STRING As String = "/stop"
        ''' <summary>
        ''' Compared as a plain string, not a pattern. It cannot collide with STOP_CUE_PATTERN,
        ''' which needs a cue name: "/cue/stop" has no segment between "cue" and "stop".
        ''' </summary>
        Public Const STOP_CUE_STRING As String = "/cue/stop"
        Public Const STOP_CUE_PATTERN As String = CUE & "/stop$"

        ' Cues (deprecated addresses, answered with a deprecation reply)
        Public Const OLD_RUN_CUE_PATTERN As String = CUE & "/go$"
        Public Const OLD_CUE_RAMP_TIME_PATTERN As String = CUE & "/rampTime$"
        Public Const OLD_CUE_TOTAL_TIME_PATTERN As String = CUE & "/totalTime$"

        ' Playbacks
        Public Const RUN_PLAYBACK_PATTERN As String = CUE & "/playback/" & NAME & "/go$"
        Public Const STOP_PLAYBACK_PATTERN As String = PLAYBACK & "/stop$"
        Public Const PLAYBACK_LIVE_SPEED_PATTERN As String = PLAYBACK & "/liveSpeed$"

        ' Sequence steps
        Public Const SEQUENCE_STEP_SPEED_PATTERN As String = SEQUENCE_STEP & "/speed$"
        ''' <summary>
        ''' Because NAME excludes slashes, each pattern fixes the number of segments. So
        ''' ".../step/3/speed" matches here, but ".../step/3/motor/M1/speed" matches only
        ''' MOTOR_MOVE_SPEED_PATTERN.
        ''' </summary>
        Public Const SEQUENCE_STEP_ACCELERATION_PATTERN As String = SEQUENCE_STEP & "/acceleration$"
        Public Const SEQUENCE_STEP_DECELERATION_PATTERN As String = SEQUENCE_STEP & "/deceleration$"
        Public Const SEQUENCE_STEP_ACCEL_RAMP_TIME_PATTERN As String = SEQUENCE_STEP & "/accelRampTime$"
        Public Const SEQUENCE_STEP_DECEL_RAMP_TIME_PATTERN As String = SEQUENCE_STEP & "/decelRampTime$"
        Public Const SEQUENCE_STEP_TOTAL_TIME_PATTERN As String = SEQUENCE_STEP & "/totalTime$"

        ' Motor movements
        Public Const MOTOR_MOVE_POSITION_PATTERN As String = MOTOR_MOVE & "/position$"
        Public Const MOTOR_MOVE_SCALE_POSITION_PATTERN As String = MOTOR_MOVE & "/scaledPosition$"
        Public Const MOTOR_MOVE_SPEED_PATTERN As String = MOTOR_MOVE & "/speed$"
        Public Const MOTOR_MOVE_ACCELERATION_PATTERN As String = MOTOR_MOVE & "/acceleration$"
        Public Const MOTOR_MOVE_DECELERATION_PATTERN As String = MOTOR_MOVE & "/deceleration$"
        Public Const MOTOR_MOVE_ACCEL_RAMP_TIME_PATTERN As String = MOTOR_MOVE & "/accelRampTime$"
        Public Const MOTOR_MOVE_DECEL_RAMP_TIME_PATTERN As String = MOTOR_MOVE & "/decelRampTime$"
        Public Const MOTOR_MOVE_TOTAL_TIME_PATTERN As String = MOTOR_MOVE & "/totalTime$"
        ''' <summary>
        ''' The spike patterns of a move name no spike, unlike MOTOR_SPIKE.
        ''' ".../motor/M1/spike/position" matches here and never MOTOR_MOVE_POSITION_PATTERN.
        ''' </summary>
        Public Const MOTOR_MOVE_SPIKE_POSITION_PATTERN As String = MOTOR_MOVE & "/spike/position$"
        Public Const MOTOR_MOVE_SPIKE_FACTOR_PATTERN As String = MOTOR_MOVE & "/spike/factor$"
        Public Const MOTOR_MOVE_SPIKE_OFFSET_PATTERN As String = MOTOR_MOVE & "/spike/offset$"
        Public Const OLD_MOTOR_MOVE_RAMP_TIME_PATTERN As String = MOTOR_MOVE & "/rampTime$"

        ' Motors
        Public Const MOTOR_POSITION_PATTERN As String = MOTOR & "/position$"
        Public Const MOTOR_STOP_PATTERN As String = MOTOR & "/stop$"
        Public Const MOTOR_RESET_DRIVE_PATTERN As String = MOTOR & "/resetDrive$"
        ''' <summary>
        ''' Needs the spike's name as its own segment, as "/motor/M1/spike/Low/position".
        ''' </summary>
        Public Const MOTOR_SPIKE_POSITION_PATTERN As String = MOTOR_SPIKE & "/position$"
        Public Const MOTOR_SPIKE_FACTOR_PATTERN As String = MOTOR_SPIKE & "/factor$"
        Public Const MOTOR_SPIKE_OFFSET_PATTERN As String = MOTOR_SPIKE & "/offset$"

    End Class
End Namespace
