''' <summary>
''' Values written to the inverter's control registers (MitsubishiModbusOffsets).
''' </summary>
Public Class MitsubishiValues
    ''' <summary>
    ''' CONTROL_MODE: run from the external terminals (the motor controller's outputs).
    ''' </summary>
    Public Const EXT_MODE As Integer = &H10
    ''' <summary>
    ''' CONTROL_MODE: run from Modbus commands.
    ''' </summary>
    Public Const NET_MODE As Integer = &H14
    ''' <summary>
    ''' No start signal.
    ''' </summary>
    Public Const STOP_COMMAND As Integer = 0
    ''' <summary>
    ''' DRIVE_CONTROL: start in reverse (STR).
    ''' </summary>
    Public Const REVERSE_ROTATION As Integer = 4
    ''' <summary>
    ''' RESET_DRIVE: inverter reset.
    ''' </summary>
    Public Const RESET_COMMAND As Integer = &H9696
    ''' <summary>
    ''' PARAMETER_CLEAR: return the parameters to their factory values.
    ''' </summary>
    Public Const PARAMETER_CLEAR_COMMAND As Integer = &H965A
    ''' <summary>
    ''' AUTO_TUNE: no tuning.
    ''' </summary>
    Public Const AUTO_TUNE_OFF As Integer = 0
    ''' <summary>
    ''' AUTO_TUNE: offline tuning on an A-series or E800.
    ''' </summary>
    Public Const AUTO_TUNE_START As Integer = 1
    ''' <summary>
    ''' AUTO_TUNE: offline tuning on a D700.
    ''' </summary>
    Public Const AUTO_TUNE_START_D700 As Integer = 11
    ''' <summary>
    ''' AUTO_TUNE read back once tuning has finished (3 on the 700 series, 13 on the 800 series).
    ''' </summary>
    Public Const AUTO_TUNE_DONE As Integer = 3
End Class
