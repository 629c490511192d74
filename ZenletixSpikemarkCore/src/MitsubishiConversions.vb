''' <summary>
''' User units per drive unit for each register: the drive holds whole numbers, so a raw 6000 in
''' BASE_FREQUENCY is 6000 * 0.01 = 60.00 Hz.
''' </summary>
Public Class MitsubishiConversions
    Public Const BASE_FREQUENCY_CONVERSION As Double = 0.01
    Public Const RATED_CURRENT_CONVERSION As Double = 0.01
    Public Const MOTOR_CAPACITY_CONVERSION As Double = 0.01
    Public Const POLES_CONVERSION As Double = 1
    Public Const RATED_VOLTAGE_CONVERSION As Double = 0.1
    Public Const RATED_FREQUENCY_CONVERSION As Double = 0.01
    Public Const TERMINAL_2_FREQUENCY_CONVERSION As Double = 0.01
    Public Const TERMINAL_2_GAIN_CONVERSION As Double = 0.1
    Public Const ENCODER_PULSES_CONVERSION As Double = 1
    Public Const OVERSPEED_DETECTION_CONVERSION As Double = 0.01
    Public Const PLC_CONVERSION As Double = 1
    Public Const CONTROL_METHOD_CONVERSION As Double = 1
    Public Const PLC_PARAM_CONVERSION As Double = 1
    Public Const OUTPUT_FREQUECY_CONVERSION As Double = 0.01
    Public Const OUTPUT_CURRENT_CONVERSION As Double = 0.01
    Public Const OUTPUT_VOLTAGE_CONVERSION As Double = 0.1
End Class
