''' <summary>
''' Opcodes of the console's serial protocol. A message is "opcode,componentId[,arg...];" (see
''' ConsoleMessageConverter), and the opcode travels as the decimal value below, so each value must
''' stay unique and stable.
''' </summary>
Public Enum ConsoleOpcodes
    HANDSHAKE = 0
    DISCONNECT = 1
    INFO = 2
    RUN_CUE = 3
    RUN_CUE_DOWN = 4
    RUN_CUE_UP = 5
    DEADMAN_DOWN = 6
    DEADMAN_UP = 7
    LOAD_NEXT_CUE = 8
    LOAD_PREV_CUE = 9
    JOG_DOWN = 10
    JOG_UP = 11
    SET_JOG_SPEED = 12
    JOG_CALIBRATION = 13
    GET_SELECTED_MOTOR_INFO = 14
    ''' <summary>
    ''' ConnectionSerial clears its busy flag on the first reply starting with "15,", the console's
    ''' heartbeat, so this value is fixed at 15.
    ''' </summary>
    HEARTBEAT = 15
    ESTOP_DOWN = 16
    ESTOP_UP = 17
    ''' <summary>
    ''' Sent to a playback's port: the loaded cue number (empty when none) and 1 when its cue holds
    ''' faults, else 0.
    ''' </summary>
    CUE_STATUS = 18
    ''' <summary>
    ''' Sent to a playback's port: the playback's speed in percent.
    ''' </summary>
    SET_SPEED = 19
End Enum
