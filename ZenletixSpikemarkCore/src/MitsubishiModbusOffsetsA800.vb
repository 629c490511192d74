''' <summary>
''' Modbus holding registers that only the A-series (A700, A800) and E800 inverters have. A D700 does
''' not answer them. Pr.1000 and above live in register 45000 + (N - 1000).
''' </summary>
Public Class MitsubishiModbusOffsetsA800
    ''' <summary>
    ''' Pr.81 number of motor poles.
    ''' </summary>
    Public Const MOTOR_POLES As Integer = 41081
    ''' <summary>
    ''' Pr.369 number of encoder pulses.
    ''' </summary>
    Public Const ENCODER_PULSES As Integer = 41369
    ''' <summary>
    ''' Pr.374 overspeed detection level.
    ''' </summary>
    Public Const OVERSPEED_DETECTION As Integer = 41374
    ''' <summary>
    ''' Pr.414 PLC function operation selection.
    ''' </summary>
    Public Const PLC_FUNCTION As Integer = 41414
    ''' <summary>
    ''' Pr.800 control method selection.
    ''' </summary>
    Public Const CONTROL_METHOD As Integer = 41800
    ''' <summary>
    ''' C14 (Pr.918) terminal 1 gain (speed).
    ''' </summary>
    Public Const TERMINAL_1_GAIN As Integer = 41918
    ''' <summary>
    ''' Pr.1199 user parameter, used by the PLC program as the brake release current.
    ''' </summary>
    Public Const BRAKE_RELEASE_CURRENT As Integer = 45199
    ''' <summary>
    ''' Inverter model name, two ASCII characters per register (high byte first), padded with
    ''' spaces. Only the 800 series answers these.
    ''' </summary>
    Public Const MODELNUMBER_CHARS_1_2 As Integer = 44001
    Public Const MODELNUMBER_CHARS_3_4 As Integer = 44002
    Public Const MODELNUMBER_CHARS_5_6 As Integer = 44003
    Public Const MODELNUMBER_CHARS_7_8 As Integer = 44004
    Public Const MODELNUMBER_CHARS_9_10 As Integer = 44005
    Public Const MODELNUMBER_CHARS_11_12 As Integer = 44006
    Public Const MODELNUMBER_13_14 As Integer = 44007
    Public Const MODELNUMBER_15_16 As Integer = 44008
    Public Const MODELNUMBER_17_18 As Integer = 44009
    Public Const MODELNUMBER_19_20 As Integer = 44010
    ''' <summary>
    ''' Inverter capacity text, two ASCII characters per register.
    ''' </summary>
    Public Const CAPACITY_CHARS_1_2 As Integer = 44011
    Public Const CAPACITY_CHARS_3_4 As Integer = 44012
    Public Const CAPACITY_CHARS_5_6 As Integer = 44013
End Class
