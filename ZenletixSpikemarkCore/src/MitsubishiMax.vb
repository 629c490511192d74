''' <summary>
''' The largest value, in user units, written to each drive parameter.
''' </summary>
Public Class MitsubishiMax
    ''' <summary>
    ''' In drive units this is 590 / BASE_FREQUENCY_CONVERSION (0.01) = 59000, the whole number the
    ''' register holds.
    ''' </summary>
    Public Const BASE_FREQUENCY_MAX As Double = 590
    Public Const RATED_CURRENT_MAX As Double = 500
    Public Const MOTOR_CAPACITY_MAX As Double = 55
    Public Const POLES_MAX As Double = 12
    ''' <summary>
    ''' With a conversion of 0.1, 1000 V is a raw 10000.
    ''' </summary>
    Public Const RATED_VOLTAGE_MAX As Double = 1000
    Public Const RATED_FREQUENCY_MAX As Double = 590
    Public Const TERMINAL_2_FREQUENCY_MAX As Double = 590
    Public Const TERMINAL_2_GAIN_MAX As Double = 300
    Public Const ENCODER_PULSES_MAX As Double = 4096
    Public Const OVERSPEED_DETECTION_MAX As Double = 400
    Public Const PLC_MAX As Double = 2
    Public Const CONTROL_METHOD_MAX As Double = 20
    ''' <summary>
    ''' With a conversion of 1, this is the raw value itself, the largest a 16-bit unsigned register
    ''' holds.
    ''' </summary>
    Public Const PLC_PARAM_MAX As Double = 65535
End Class
