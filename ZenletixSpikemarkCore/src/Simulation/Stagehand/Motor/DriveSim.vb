Imports Zenletix.SpikemarkCore.DriveStates

Namespace Simulation.Stagehand.Motor
''' <summary>
''' The inverter behind a simulated motor controller: an 800 series drive answering the Modbus
''' register reads and writes the controller forwards. Each request leaves one answer (register,
''' value) that the controller reports in a later fast status; a write is answered with the value
''' written. A reset leaves the drive silent for RESET_MILLISECONDS; offline tuning reports done
''' after AUTO_TUNE_MILLISECONDS. The output monitors follow the motor's speed.
''' </summary>
Public Class DriveSim
    Public Const RESET_MILLISECONDS As Integer = 500
    Public Const AUTO_TUNE_MILLISECONDS As Integer = 2000
    ''' <summary>
    ''' Model and capacity as the drive's name registers hold them.
    ''' </summary>
    Private Const MODEL_NAME As String = "FR-A840-00250-2-60"
    Private Const CAPACITY_NAME As String = "7.5K"

    ''' <summary>
    ''' Holds every register the drive answers from, apart from unwritten parameter registers. A
    ''' write to a parameter register adds a key here, so later reads return that value until
    ''' LoadFactoryValues clears it.
    ''' </summary>
    Private ReadOnly _registers As New Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' A first-in, first-out queue. Each ReadRegister or WriteRegister call enqueues exactly one
    ''' answer, and TryTakeAnswer removes one, so a burst of requests is reported over as many later
    ''' status calls.
    ''' </summary>
    Private ReadOnly _answers As New Queue(Of KeyValuePair(Of Integer, Integer))
    Private _silentUntil As Integer
    ''' <summary>
    ''' _silentUntil only matters while this flag is set.
    ''' </summary>
    Private _isSilent As Boolean
    ''' <summary>
    ''' Holds the tick of the last write to AUTO_TUNE, and only AUTO_TUNE reads compare against it.
    ''' </summary>
    Private _autoTuneStart As Integer

    Public Sub New()
        ' ReadRegister and OutputHertz index _registers directly, so these keys must exist or
        ' those lookups throw KeyNotFoundException.
        LoadFactoryValues()
    End Sub

    ''' <param name="countsPerSecond">The motor's speed, for the output monitors.</param>
    Public Sub ReadRegister(register As Integer, countsPerSecond As Double)
        ' A silent drive still enqueues an answer, so the controller sees one answer for each
        ' request.
        If IsSilent() Then
            Answer(register, BaseDriveState.NO_DRIVE_RESPONSE)
            Return
        End If
        Select Case register
            Case MitsubishiModbusOffsets.OUTPUT_FREQUECY
                ' OutputHertz gives hertz, which is scaled to register units. With the defaults of
                ' 1024 pulses and 4 poles, 4096 counts per second is 1 revolution per second,
                ' which is 2 Hz.
                Answer(register, CInt(OutputHertz(countsPerSecond) / MitsubishiConversions.OUTPUT_FREQUECY_CONVERSION))
            Case MitsubishiModbusOffsets.OUTPUT_CURRENT
                ' Load is 0 at standstill and 0.3 at any motion, rising linearly to 1.0 at the
                ' rated frequency. At half the rated frequency the load is 0.3 + 0.35 = 0.65, so
                ' the current reads 1500 × 0.65 = 975.
                Dim load As Double = If(OutputHertz(countsPerSecond) > 0, 0.3 + 0.7 * Math.Min(1.0, OutputHertz(countsPerSecond) / (_registers(MitsubishiModbusOffsets.RATED_FREQUENCY) * MitsubishiConversions.RATED_FREQUENCY_CONVERSION)), 0)
                Answer(register, CInt(_registers(MitsubishiModbusOffsets.RATED_CURRENT) * load))
            Case MitsubishiModbusOffsets.OUTPUT_VOLTAGE
                ' Voltage rises linearly up to the base frequency and then holds at the rated
                ' voltage. At half the base frequency it reads 4600 × 0.5 = 2300.
                Dim share As Double = Math.Min(1.0, OutputHertz(countsPerSecond) / (_registers(MitsubishiModbusOffsets.BASE_FREQUENCY) * MitsubishiConversions.BASE_FREQUENCY_CONVERSION))
                Answer(register, CInt(_registers(MitsubishiModbusOffsets.RATED_VOLTAGE) * share))
            Case MitsubishiModbusOffsets.AUTO_TUNE
                Dim setting As Integer = _registers(register)
                ' The stored setting is never changed to done; each read works it out again. After
                ' a write at tick 1000, a read at 2500 returns the setting and a read at 3000
                ' returns AUTO_TUNE_DONE.
                If setting <> MitsubishiValues.AUTO_TUNE_OFF AndAlso Environment.TickCount - _autoTuneStart >= AUTO_TUNE_MILLISECONDS Then
                    setting = MitsubishiValues.AUTO_TUNE_DONE
                End If
                Answer(register, setting)
            Case Else
                ' A stored value comes first, then 0 for a parameter register that was never
                ' written, and the exception response for anything else.
                If _registers.ContainsKey(register) Then
                    Answer(register, _registers(register))
                ElseIf IsParameterRegister(register) Then
                    Answer(register, 0)
                Else
                    Answer(register, BaseDriveState.DRIVE_EXCEPTION_RESPONSE)
                End If
        End Select
    End Sub

    Public Sub WriteRegister(register As Integer, value As Integer)
        If IsSilent() Then
            Answer(register, BaseDriveState.NO_DRIVE_RESPONSE)
            Return
        End If
        Select Case register
            Case MitsubishiModbusOffsets.RESET_DRIVE
                ' The drive resets before it can answer.
                Answer(register, BaseDriveState.NO_DRIVE_RESPONSE)
                ' From here on, requests answer NO_DRIVE_RESPONSE for RESET_MILLISECONDS. The
                ' registers are kept, unlike with PARAMETER_CLEAR.
                BeSilent()
            Case MitsubishiModbusOffsets.PARAMETER_CLEAR
                ' The echo is queued before the clear, so the answer still goes out even though
                ' the drive then falls silent.
                Answer(register, value)
                ' This drops every written register and sets AUTO_TUNE back to off.
                LoadFactoryValues()
                BeSilent()
            Case Else
                ' A write can add a new key only inside the parameter ranges. Any other register
                ' must already exist.
                If Not _registers.ContainsKey(register) AndAlso Not IsParameterRegister(register) Then
                    Answer(register, BaseDriveState.DRIVE_EXCEPTION_RESPONSE)
                    Return
                End If
                ' The tuning timer restarts on every write to AUTO_TUNE, including a write of off.
                If register = MitsubishiModbusOffsets.AUTO_TUNE Then _autoTuneStart = Environment.TickCount
                _registers(register) = value
                Answer(register, value)
        End Select
    End Sub

    ''' <summary>
    ''' Takes the oldest answer not yet reported.
    ''' </summary>
    Public Function TryTakeAnswer(ByRef register As Integer, ByRef value As Integer) As Boolean
        ' When the queue is empty, the ByRef arguments are left untouched and the caller reports
        ' the ready code instead.
        If _answers.Count = 0 Then Return False
        Dim answer As KeyValuePair(Of Integer, Integer) = _answers.Dequeue()
        register = answer.Key
        value = answer.Value
        Return True
    End Function

    Private Sub Answer(register As Integer, value As Integer)
        _answers.Enqueue(New KeyValuePair(Of Integer, Integer)(register, value))
    End Sub

    Private Sub BeSilent()
        _isSilent = True
        _silentUntil = Environment.TickCount + RESET_MILLISECONDS
    End Sub

    Private Function IsSilent() As Boolean
        ' Silence ends lazily: the first check at or after the deadline clears the flag.
        If _isSilent AndAlso Environment.TickCount - _silentUntil >= 0 Then _isSilent = False
        Return _isSilent
    End Function

    ''' <summary>
    ''' Pr.0 to Pr.999 and Pr.1000 to Pr.1999 all exist.
    ''' </summary>
    Private Shared Function IsParameterRegister(register As Integer) As Boolean
        ' Two half-open blocks of 1000 registers each. FIRST_PARAM_REGISTER + 999 is inside the
        ' first block; + 1000 is not.
        Return (register >= DriveParameter.FIRST_PARAM_REGISTER And register < DriveParameter.FIRST_PARAM_REGISTER + 1000) _
            Or (register >= DriveParameter.FIRST_EXTENDED_PARAM_REGISTER And register < DriveParameter.FIRST_EXTENDED_PARAM_REGISTER + 1000)
    End Function

    ''' <summary>
    ''' The inverter's output frequency for a motor speed: revolutions per second (four counts per
    ''' encoder pulse) times pole pairs.
    ''' </summary>
    Private Function OutputHertz(countsPerSecond As Double) As Double
        ' Four counts per encoder pulse, so the default 1024 pulses give 4096 counts per
        ' revolution.
        Dim countsPerRevolution As Integer = _registers(MitsubishiModbusOffsetsA800.ENCODER_PULSES) * 4
        ' When the encoder pulses are written as 0 or less, the frequency reads 0 and the output
        ' monitors read 0 instead of dividing by zero.
        If countsPerRevolution <= 0 Then Return 0
        ' Math.Abs makes reverse running report a positive frequency. Dividing the poles by 2
        ' gives pole pairs.
        Return Math.Abs(countsPerSecond) / countsPerRevolution * _registers(MitsubishiModbusOffsetsA800.MOTOR_POLES) / 2.0
    End Function

    Private Sub LoadFactoryValues()
        ' Clearing first removes every register written since the last load, parameter registers
        ' included.
        _registers.Clear()
        _registers(MitsubishiModbusOffsets.DRIVE_CONTROL) = MitsubishiValues.STOP_COMMAND
        _registers(MitsubishiModbusOffsets.CONTROL_MODE) = MitsubishiValues.EXT_MODE
        ' Every register from FAULT_HISTORY_1 through FAULT_HISTORY_8, inclusive, reads 0.
        For register As Integer = MitsubishiModbusOffsets.FAULT_HISTORY_1 To MitsubishiModbusOffsets.FAULT_HISTORY_8
            _registers(register) = 0
        Next
        _registers(MitsubishiModbusOffsets.BASE_FREQUENCY) = 6000
        _registers(MitsubishiModbusOffsets.RATED_CURRENT) = 1500
        _registers(MitsubishiModbusOffsets.OPERATION_MODE) = 0
        _registers(MitsubishiModbusOffsets.MOTOR_CAPACITY) = 750
        _registers(MitsubishiModbusOffsets.RATED_VOLTAGE) = 4600
        _registers(MitsubishiModbusOffsets.RATED_FREQUENCY) = 6000
        _registers(MitsubishiModbusOffsets.AUTO_TUNE) = MitsubishiValues.AUTO_TUNE_OFF
        _registers(MitsubishiModbusOffsets.TERMINAL_2_FREQUENCY) = 6000
        _registers(MitsubishiModbusOffsets.TERMINAL_2_FREQUENCY_GAIN) = 1000
        _registers(MitsubishiModbusOffsetsA800.MOTOR_POLES) = 4
        _registers(MitsubishiModbusOffsetsA800.ENCODER_PULSES) = 1024
        _registers(MitsubishiModbusOffsetsA800.OVERSPEED_DETECTION) = 6600
        _registers(MitsubishiModbusOffsetsA800.PLC_FUNCTION) = 1
        _registers(MitsubishiModbusOffsetsA800.CONTROL_METHOD) = 0
        _registers(MitsubishiModbusOffsetsA800.TERMINAL_1_GAIN) = 6000
        _registers(MitsubishiModbusOffsetsA800.BRAKE_RELEASE_CURRENT) = 30
        ' The model name spans 10 registers (20 characters) and the capacity spans 3 registers (6
        ' characters), each padded with spaces.
        StoreText(MitsubishiModbusOffsetsA800.MODELNUMBER_CHARS_1_2, MODEL_NAME, 10)
        StoreText(MitsubishiModbusOffsetsA800.CAPACITY_CHARS_1_2, CAPACITY_NAME, 3)
    End Sub

    ''' <summary>
    ''' Two characters per register, high byte first, padded with spaces.
    ''' </summary>
    Private Sub StoreText(firstRegister As Integer, text As String, registerCount As Integer)
        ' Only the first registerCount × 2 characters are stored. For example, "7.5K" pads to
        ' "7.5K  ", and its first register is (55 << 8) Or 46 = 14126.
        Dim padded As String = text.PadRight(registerCount * 2)
        For index As Integer = 0 To registerCount - 1
            _registers(firstRegister + index) = (AscW(padded(index * 2)) << 8) Or AscW(padded(index * 2 + 1))
        Next
    End Sub
End Class
End Namespace
