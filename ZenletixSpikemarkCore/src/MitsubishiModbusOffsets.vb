''' <summary>
''' Modbus holding registers of a Mitsubishi inverter that every supported family (A700, A800,
''' D700, E800) has. Parameter Pr.N lives in register 41000 + N (DriveParameter.FIRST_PARAM_REGISTER);
''' the 40xxx registers are the inverter's control, monitor and fault-history registers.
''' </summary>
Public Class MitsubishiModbusOffsets
    ''' <summary>
    ''' Writing MitsubishiValues.RESET_COMMAND resets the inverter; it stops answering for a moment.
    ''' </summary>
    Public Const RESET_DRIVE As Integer = 40002
    ''' <summary>
    ''' Writing MitsubishiValues.PARAMETER_CLEAR_COMMAND returns the parameters to their defaults.
    ''' </summary>
    Public Const PARAMETER_CLEAR As Integer = 40003
    ''' <summary>
    ''' Inverter control input command (start forward, start reverse, stop).
    ''' </summary>
    Public Const DRIVE_CONTROL As Integer = 40009
    ''' <summary>
    ''' Operation mode of the inverter (external terminals or network).
    ''' </summary>
    Public Const CONTROL_MODE As Integer = 40010
    Public Const OUTPUT_FREQUECY As Integer = 40201
    Public Const OUTPUT_CURRENT As Integer = 40202
    Public Const OUTPUT_VOLTAGE As Integer = 40203
    ''' <summary>
    ''' Fault history, latest first. Each holds a fault code (Drive.DriveErrors) or 0.
    ''' </summary>
    Public Const FAULT_HISTORY_1 As Integer = 40501
    Public Const FAULT_HISTORY_2 As Integer = 40502
    Public Const FAULT_HISTORY_3 As Integer = 40503
    Public Const FAULT_HISTORY_4 As Integer = 40504
    Public Const FAULT_HISTORY_5 As Integer = 40505
    Public Const FAULT_HISTORY_6 As Integer = 40506
    Public Const FAULT_HISTORY_7 As Integer = 40507
    Public Const FAULT_HISTORY_8 As Integer = 40508
    ''' <summary>
    ''' Pr.3 base frequency.
    ''' </summary>
    Public Const BASE_FREQUENCY As Integer = 41003
    ''' <summary>
    ''' Pr.9 rated motor current (electronic thermal relay).
    ''' </summary>
    Public Const RATED_CURRENT As Integer = 41009
    ''' <summary>
    ''' Pr.79 operation mode selection.
    ''' </summary>
    Public Const OPERATION_MODE As Integer = 41079
    ''' <summary>
    ''' Pr.80 motor capacity.
    ''' </summary>
    Public Const MOTOR_CAPACITY As Integer = 41080
    ''' <summary>
    ''' Pr.83 rated motor voltage.
    ''' </summary>
    Public Const RATED_VOLTAGE As Integer = 41083
    ''' <summary>
    ''' Pr.84 rated motor frequency.
    ''' </summary>
    Public Const RATED_FREQUENCY As Integer = 41084
    ''' <summary>
    ''' Pr.96 auto tuning setting and status.
    ''' </summary>
    Public Const AUTO_TUNE As Integer = 41096
    ''' <summary>
    ''' Pr.125 terminal 2 frequency setting gain frequency.
    ''' </summary>
    Public Const TERMINAL_2_FREQUENCY As Integer = 41125
    ''' <summary>
    ''' C4 (Pr.903) terminal 2 frequency setting gain, in percent.
    ''' </summary>
    Public Const TERMINAL_2_FREQUENCY_GAIN As Integer = 42093
End Class
