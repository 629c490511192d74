''' <summary>
''' Opcodes of the motor controller protocol, kept as text. A request is the opcode, the axis (always
''' 1) and the arguments, separated by commas, for example "12,1" starts motion. Every reply begins
''' with the opcode it answers; a command is acknowledged with "opcode,0". Codes 15 to 19 belong to
''' FxOpcodes. The simulated motor (Simulation.Stagehand.Motor.MotorSim) answers the same codes.
''' </summary>
Public Class MotorOpcodes
    Public Const READ_ACTUAL_POSITION As String = "1"
    Public Const READ_ACTUAL_VELOCITY As String = "2"
    Public Const LIMIT_STATUS As String = "3"
    Public Const READ_SIGNALS As String = "4"
    Public Const ENABLE_AXIS As String = "5"
    Public Const DISABLE_AXIS As String = "6"
    Public Const KILL As String = "7"
    Public Const MANUAL_MODE As String = "8"
    Public Const AUTO_MODE As String = "9"
    Public Const SET_MANUAL_SPEED As String = "10"
    ''' <summary>
    ''' Arguments: accel, speed, position, decel, 0 (motor units).
    ''' </summary>
    Public Const LOAD_TRAJECTORY As String = "11"
    Public Const START_MOTION As String = "12"
    ''' <summary>
    ''' Optional argument: the stop time in seconds; a negative time lets a move that ends sooner run
    ''' to its end.
    ''' </summary>
    Public Const SOFT_STOP As String = "13"
    Public Const DEFINE_HOME As String = "14"
    Public Const LOAD_FILTER As String = "20"
    Public Const UPDATE_FILTER As String = "21"
    Public Const LOAD_POSITION_ERROR As String = "22"
    Public Const LOAD_POSITION_ERROR_INTERRUPT As String = "23"
    Public Const CLEAR_POSITION_ERROR As String = "24"
    Public Const RESET_INTERRUPTS As String = "25"
    ''' <summary>
    ''' Arguments: speed, position.
    ''' </summary>
    Public Const LOAD_TRAJECTORY_WITHOUT_ACCEL As String = "26"
    Public Const LOAD_TRAJECTORY_WITH_ANOTHER_RUNNING As String = "27"
    Public Const UPDATE_RUNNING_SPEED As String = "28"
    ''' <summary>
    ''' Arguments: direction (1 forward, 0 reverse), accel, speed.
    ''' </summary>
    Public Const VELOCITY_JOG As String = "29"
    ''' <summary>
    ''' Arguments: direction, speed.
    ''' </summary>
    Public Const VELOCITY_JOG_NO_ACCEL As String = "30"
    Public Const GROUP_JOG As String = "31"
    Public Const GROUP_JOG_NO_ACCEL As String = "32"
    Public Const ENABLE_GROUP_MOTION As String = "33"
    Public Const MOTION_GROUP_STATUS As String = "34"
    ''' <summary>
    ''' Reply fields are laid out as FastStatusFields.
    ''' </summary>
    Public Const FAST_STATUS As String = "35"
    ''' <summary>
    ''' Reply fields are laid out as ExtendedFastStatusFields.
    ''' </summary>
    Public Const EXTENDED_FAST_STATUS As String = "36"
    Public Const READ_LOAD_CELL_CONFIG As String = "37"
    Public Const GET_ENCODER_INFO As String = "38"
    Public Const CLEAR_ENCODER_OFFSET As String = "39"
    Public Const RE_INIT_MOTION_CONTROLLER As String = "40"
    Public Const GET_SPEED_LIMITED_ZONE_PARAMS As String = "41"
    Public Const SET_SPEED_LIMITED_ZONE_PARAMS As String = "42"
    Public Const SET_TIME As String = "43"
    Public Const SET_NAME As String = "44"
    Public Const FLUX_DRIVE As String = "45"
    Public Const REQUEST_CAT1_STOP As String = "46"
    Public Const AUX_OUTPUT_2_STROBE As String = "47"
    ''' <summary>
    ''' Arguments: register, count. The drive's answer comes back in the Modbus fields of the next
    ''' fast status.
    ''' </summary>
    Public Const MODBUS_READ_REGISTER As String = "48"
    ''' <summary>
    ''' Arguments: register, value.
    ''' </summary>
    Public Const MODBUS_WRITE_REGISTER As String = "49"
    Public Const DOWNLOAD_BIN_FILE As String = "50"

    ''' <summary>
    ''' Not an opcode: the RESET_INTERRUPTS mask that clears only the excessive position error
    ''' interrupt (bit 5 cleared, all others kept).
    ''' </summary>
    Public Const RESET_POSITION_ERROR_REGISTER As String = "223"
End Class
