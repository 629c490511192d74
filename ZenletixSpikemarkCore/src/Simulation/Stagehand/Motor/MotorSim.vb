Imports System.Globalization
Imports Zenletix.SpikemarkCore.DriveStates
Imports Zenletix.SpikemarkCore.Simulation.Stagehand.Motor.States

Namespace Simulation.Stagehand.Motor
''' <summary>
''' The simulated motor controller (with its drive, DriveSim) that a SimConnection talks to when a
''' Motor is simulating. It answers every MotorOpcodes request the program sends: motion commands
''' go to the State, the status requests are answered from the axis, and Modbus requests go to the
''' drive, whose answers come back one per fast status. Positions are encoder counts; speeds and
''' accelerations travel as counts per sample (per sample squared) times FIXED_POINT_ONE, as the
''' program's Speed converts them.
''' </summary>
Partial Public Class MotorSim

    Public Const SAMPLES_PER_SECOND As Double = Global.Zenletix.SpikemarkCore.Speed.SAMPLES_PER_SECOND
    Public Const FIXED_POINT_ONE As Double = Global.Zenletix.SpikemarkCore.Speed.FIXED_POINT_ONE
    ''' <summary>
    ''' Full manual speed in counts per sample.
    ''' </summary>
    Public Const DEFAULT_MAX_MANUAL_SPEED As Integer = 16
    Public Const SIMULATED_HARDWARE_VERSION As Integer = 6
    Public Const SIMULATED_FIRMWARE_VERSION As Integer = 1

    ''' <summary>
    ''' Requests (poller thread) and Update (timer thread) take turns.
    ''' </summary>
    Private ReadOnly _simulationLock As New Object
    Private ReadOnly _drive As New DriveSim

    ''' <summary>
    ''' Converts a speed (or acceleration) as sent, counts per sample times FIXED_POINT_ONE, to
    ''' counts per sample.
    ''' </summary>
    Public Shared Function NetToMotorSpeed(netValue As Double) As Double
        Return netValue / FIXED_POINT_ONE
    End Function

    ''' <summary>
    ''' A disabled axis reports its motor off.
    ''' </summary>
    Public Property AxisEnabled As Boolean = True

    ''' <summary>
    ''' Set when a speed-limited zone stopped the axis; cleared when the next motion starts.
    ''' </summary>
    Public Property WasSLZAbort As Boolean

    ''' <summary>
    ''' Acceleration of the velocity jogs, counts per second squared.
    ''' </summary>
    Public Property JogAccel As Double

    ''' <summary>
    ''' Acceleration and deceleration of the last trajectory loaded with them, counts per second
    ''' squared; a load without acceleration uses them.
    ''' </summary>
    Public Property TrajectoryAccel As Double
    Public Property TrajectoryDecel As Double

    ''' <summary>
    ''' Speed-limited zones as SET_SPEED_LIMITED_ZONE_PARAMS sent them: from the forward position up
    ''' and from the reverse position down the speed may not exceed the zone's speed (motor units).
    ''' </summary>
    Public Property SlzForwardPosition As Integer
    Public Property SlzForwardSpeed As Integer
    Public Property SlzReversePosition As Integer
    Public Property SlzReverseSpeed As Integer

    ''' <summary>
    ''' A new home: the present position becomes the given one.
    ''' </summary>
    Public Sub ResetPosition(position As Double)
        ActualPosition = CInt(Math.Round(position))
    End Sub

    Private Sub InitSimulation()
        MaxSpeed = DEFAULT_MAX_MANUAL_SPEED
        _processors(MotorOpcodes.FAST_STATUS) = New RequestProcessor(AddressOf ProcessFastStatus)
        _processors(MotorOpcodes.EXTENDED_FAST_STATUS) = New RequestProcessor(AddressOf ProcessExtendedFastStatus)
        _processors(MotorOpcodes.READ_ACTUAL_VELOCITY) = New RequestProcessor(AddressOf ProcessActualVelocity)
        _processors(MotorOpcodes.READ_SIGNALS) = New RequestProcessor(AddressOf ProcessSignals)
        _processors(MotorOpcodes.DEFINE_HOME) = New RequestProcessor(Function(args) State.DefineHome(args))
        _processors(MotorOpcodes.LOAD_TRAJECTORY) = New RequestProcessor(Function(args) State.LoadTrajectory(args))
        _processors(MotorOpcodes.LOAD_TRAJECTORY_WITHOUT_ACCEL) = New RequestProcessor(Function(args) State.LoadTrajectoryWithoutAccel(args))
        _processors(MotorOpcodes.LOAD_TRAJECTORY_WITH_ANOTHER_RUNNING) = New RequestProcessor(Function(args) State.LoadTrajectoryWithAnotherRunning(args))
        _processors(MotorOpcodes.START_MOTION) = New RequestProcessor(Function(args) State.StartMotion(args))
        _processors(MotorOpcodes.SOFT_STOP) = New RequestProcessor(Function(args) State.SoftStop(args))
        _processors(MotorOpcodes.REQUEST_CAT1_STOP) = New RequestProcessor(Function(args) State.SoftStop(args))
        _processors(MotorOpcodes.UPDATE_RUNNING_SPEED) = New RequestProcessor(Function(args) State.UpdateRunningSpeed(args))
        _processors(MotorOpcodes.VELOCITY_JOG) = New RequestProcessor(Function(args) State.VelocityJog(args))
        _processors(MotorOpcodes.GROUP_JOG) = New RequestProcessor(Function(args) State.VelocityJog(args))
        _processors(MotorOpcodes.VELOCITY_JOG_NO_ACCEL) = New RequestProcessor(Function(args) State.VelocityJogNoAccel(args))
        _processors(MotorOpcodes.GROUP_JOG_NO_ACCEL) = New RequestProcessor(Function(args) State.VelocityJogNoAccel(args))
        _processors(MotorOpcodes.MODBUS_READ_REGISTER) = New RequestProcessor(AddressOf ProcessModbusRead)
        _processors(MotorOpcodes.MODBUS_WRITE_REGISTER) = New RequestProcessor(AddressOf ProcessModbusWrite)
        _processors(MotorOpcodes.GET_ENCODER_INFO) = New RequestProcessor(AddressOf ProcessEncoderInfo)
        _processors(MotorOpcodes.GET_SPEED_LIMITED_ZONE_PARAMS) = New RequestProcessor(AddressOf ProcessGetSpeedLimitedZoneParams)
        _processors(MotorOpcodes.SET_SPEED_LIMITED_ZONE_PARAMS) = New RequestProcessor(AddressOf ProcessSetSpeedLimitedZoneParams)
        ' No load cell is fitted, so its configuration reply carries no values.
        _processors(MotorOpcodes.READ_LOAD_CELL_CONFIG) = New RequestProcessor(AddressOf ProcessAcknowledged)
        _processors(MotorOpcodes.MOTION_GROUP_STATUS) = New RequestProcessor(Function(args) GenerateResponse(args(0), MotorEnums.GroupStatuses.GroupOk))
        ' Taken without changing anything the simulation shows.
        For Each opcode As String In {MotorOpcodes.LOAD_FILTER, MotorOpcodes.UPDATE_FILTER, MotorOpcodes.LOAD_POSITION_ERROR,
                                      MotorOpcodes.LOAD_POSITION_ERROR_INTERRUPT, MotorOpcodes.CLEAR_POSITION_ERROR, MotorOpcodes.RESET_INTERRUPTS,
                                      MotorOpcodes.ENABLE_GROUP_MOTION, MotorOpcodes.CLEAR_ENCODER_OFFSET, MotorOpcodes.RE_INIT_MOTION_CONTROLLER,
                                      MotorOpcodes.SET_TIME, MotorOpcodes.SET_NAME, MotorOpcodes.FLUX_DRIVE, MotorOpcodes.AUX_OUTPUT_2_STROBE,
                                      MotorOpcodes.DOWNLOAD_BIN_FILE}
            _processors(opcode) = New RequestProcessor(AddressOf ProcessAcknowledged)
        Next
    End Sub

    Private Function ProcessAcknowledged(args As String()) As String
        Return GenerateResponse(args(0), Stagehand.ErrorCode.NONE)
    End Function

    Private Function ProcessActualVelocity(args As String()) As String
        Return GenerateResponse(MotorOpcodes.READ_ACTUAL_VELOCITY, MotorVelocity())
    End Function

    Private Function ProcessSignals(args As String()) As String
        Return GenerateResponse(MotorOpcodes.READ_SIGNALS, SignalStatus())
    End Function

    ''' <summary>
    ''' Arguments: register, count. The drive's answer comes in a later fast status.
    ''' </summary>
    Private Function ProcessModbusRead(args As String()) As String
        _drive.ReadRegister(CInt(ParseNumber(args(2))), State.GetSpeed() * SAMPLES_PER_SECOND)
        Return GenerateResponse(args(0), Stagehand.ErrorCode.NONE)
    End Function

    ''' <summary>
    ''' Arguments: register, value.
    ''' </summary>
    Private Function ProcessModbusWrite(args As String()) As String
        _drive.WriteRegister(CInt(ParseNumber(args(2))), CInt(ParseNumber(args(3))))
        Return GenerateResponse(args(0), Stagehand.ErrorCode.NONE)
    End Function

    ''' <summary>
    ''' An incremental encoder: not absolute, no offset, no error.
    ''' </summary>
    Private Function ProcessEncoderInfo(args As String()) As String
        Return GenerateResponse(MotorOpcodes.GET_ENCODER_INFO, "0,0,0")
    End Function

    Private Function ProcessGetSpeedLimitedZoneParams(args As String()) As String
        Return GenerateResponse(MotorOpcodes.GET_SPEED_LIMITED_ZONE_PARAMS, $"{SlzForwardPosition},{SlzForwardSpeed},{SlzReversePosition},{SlzReverseSpeed}")
    End Function

    ''' <summary>
    ''' Arguments: forward position, forward speed, reverse position, reverse speed.
    ''' </summary>
    Private Function ProcessSetSpeedLimitedZoneParams(args As String()) As String
        SlzForwardPosition = CInt(ParseNumber(args(2)))
        SlzForwardSpeed = CInt(ParseNumber(args(3)))
        SlzReversePosition = CInt(ParseNumber(args(4)))
        SlzReverseSpeed = CInt(ParseNumber(args(5)))
        Return GenerateResponse(args(0), Stagehand.ErrorCode.NONE)
    End Function

    ''' <summary>
    ''' The short status, laid out as FastStatusFields.
    ''' </summary>
    Private Function ProcessFastStatus(args As String()) As String
        Dim fields(FieldCount(GetType(FastStatusFields)) - 1) As Integer
        fields(FastStatusFields.Opcode) = CInt(MotorOpcodes.FAST_STATUS)
        fields(FastStatusFields.HardwareVersion) = SIMULATED_HARDWARE_VERSION
        fields(FastStatusFields.FirmwareVersion) = SIMULATED_FIRMWARE_VERSION
        fields(FastStatusFields.Milliseconds) = Environment.TickCount And Integer.MaxValue
        fields(FastStatusFields.ActualPosition) = ActualPosition
        fields(FastStatusFields.DesiredPosition) = ActualPosition
        fields(FastStatusFields.ActualVelocity) = MotorVelocity()
        fields(FastStatusFields.DesiredVelocity) = MotorVelocity()
        fields(FastStatusFields.Limits) = CurrentLimitStatus()
        fields(FastStatusFields.DetailStatus) = DetailStatus()
        fields(FastStatusFields.GroupMotionMotorStatus) = MotorEnums.GroupStatuses.GroupOk
        ReportDriveAnswer(fields, FastStatusFields.ModbusRequestedReg, FastStatusFields.ModbusNumRegs, FastStatusFields.ModbusReg1)
        Return String.Join(",", fields) & ";"
    End Function

    ''' <summary>
    ''' The long status of version 6 and later, laid out as ExtendedFastStatusFields. The motion
    ''' controller's registers use the bits MotorActivityStatus, MotorEventStatus, MotorSignalStatus
    ''' and MotorOperatingModeStatus decode.
    ''' </summary>
    Private Function ProcessExtendedFastStatus(args As String()) As String
        Dim fields(FieldCount(GetType(ExtendedFastStatusFields)) - 1) As Integer
        Dim limits As Integer = CurrentLimitStatus()
        Dim fwdLimit As Integer = If((limits And Stagehand.LimitStatus.FWD_LIMIT) <> 0, 1, 0)
        Dim revLimit As Integer = If((limits And Stagehand.LimitStatus.REV_LIMIT) <> 0, 1, 0)
        Dim moving As Boolean = State.IsMoving()
        fields(ExtendedFastStatusFields.Opcode) = CInt(MotorOpcodes.EXTENDED_FAST_STATUS)
        fields(ExtendedFastStatusFields.HardwareVersion) = SIMULATED_HARDWARE_VERSION
        fields(ExtendedFastStatusFields.FirmwareVersion) = SIMULATED_FIRMWARE_VERSION
        fields(ExtendedFastStatusFields.Milliseconds) = Environment.TickCount And Integer.MaxValue
        fields(ExtendedFastStatusFields.ActualPosition) = ActualPosition
        fields(ExtendedFastStatusFields.DesiredPosition) = ActualPosition
        fields(ExtendedFastStatusFields.ActualVelocity) = MotorVelocity()
        fields(ExtendedFastStatusFields.DesiredVelocity) = MotorVelocity()
        fields(ExtendedFastStatusFields.DesiredAcceleration) = CInt(State.GetAcceleration() * FIXED_POINT_ONE)
        fields(ExtendedFastStatusFields.MotorCommand) = If(MaxSpeed > 0, CInt(Math.Max(-1.0, Math.Min(1.0, State.GetSpeed() / MaxSpeed)) * 32767), 0)
        ' Activity: in motion (1024) or settled (128); position loop on (256); limits (2048, 4096).
        fields(ExtendedFastStatusFields.ActivityStatus) = If(moving, 1024, 128) Or If(AxisEnabled, 256, 0) Or fwdLimit * 2048 Or revLimit * 4096
        ' Events: motion complete (1); limits (32, 64).
        fields(ExtendedFastStatusFields.EventStatus) = If(moving, 0, 1) Or fwdLimit * 32 Or revLimit * 64
        ' Signals: limits (16, 32).
        fields(ExtendedFastStatusFields.SignalStatus) = SignalStatus()
        ' Operating mode: axis, motor output, position loop and trajectory enabled.
        fields(ExtendedFastStatusFields.OperatingMode) = If(AxisEnabled, 1 Or 2 Or 16 Or 32, 0)
        fields(ExtendedFastStatusFields.FwdLimit) = fwdLimit
        fields(ExtendedFastStatusFields.RevLimit) = revLimit
        fields(ExtendedFastStatusFields.GroupMotionMotorStatus) = MotorEnums.GroupStatuses.GroupOk
        fields(ExtendedFastStatusFields.IsSoftStopping) = If(TypeOf State Is MovementRunning AndAlso TypeOf DirectCast(State, MovementRunning).TrajectorySim Is SoftStopTrajectorySimulation, 1, 0)
        ReportDriveAnswer(fields, ExtendedFastStatusFields.ModbusRequestedReg, ExtendedFastStatusFields.ModbusNumRegs, ExtendedFastStatusFields.ModbusReg1)
        fields(ExtendedFastStatusFields.SpeedLimitedZoneAbort) = State.IsSLZAbort()
        Return String.Join(",", fields) & ";"
    End Function

    ''' <summary>
    ''' The drive's oldest answer not yet reported, or the ready code when there is none.
    ''' </summary>
    Private Sub ReportDriveAnswer(fields As Integer(), requestedRegisterField As Integer, registerCountField As Integer, firstRegisterField As Integer)
        Dim register As Integer
        Dim value As Integer
        If _drive.TryTakeAnswer(register, value) Then
            fields(requestedRegisterField) = register
            fields(registerCountField) = 1
            fields(firstRegisterField) = value
        Else
            fields(firstRegisterField) = BaseDriveState.UNSIGNED_READY_FOR_NEXT_RESPONSE
        End If
    End Sub

    ''' <summary>
    ''' The number of fields of a status layout: one past its highest field.
    ''' </summary>
    Private Shared Function FieldCount(layout As Type) As Integer
        Return [Enum].GetValues(layout).Cast(Of Integer)().Max() + 1
    End Function

    ''' <summary>
    ''' Signed speed in motor units (counts per sample times FIXED_POINT_ONE).
    ''' </summary>
    Private Function MotorVelocity() As Integer
        Return CInt(State.GetSpeed() * FIXED_POINT_ONE)
    End Function

    Private Function CurrentLimitStatus() As Integer
        Dim reply As String = State.LimitStatus(Nothing)
        Return CInt(reply.Split(","c)(1).TrimEnd(";"c))
    End Function

    ''' <summary>
    ''' The motion controller's status byte: trajectory complete (4), motor off (128).
    ''' </summary>
    Private Function DetailStatus() As Integer
        Return If(State.IsMoving(), 0, 4) Or If(AxisEnabled, 0, 128)
    End Function

    ''' <summary>
    ''' Positive limit (16) and negative limit (32) inputs.
    ''' </summary>
    Private Function SignalStatus() As Integer
        Dim limits As Integer = CurrentLimitStatus()
        Return If((limits And Stagehand.LimitStatus.FWD_LIMIT) <> 0, 16, 0) Or If((limits And Stagehand.LimitStatus.REV_LIMIT) <> 0, 32, 0)
    End Function

    Private Shared Function ParseNumber(value As String) As Double
        Return Double.Parse(value, NumberStyles.Float, CultureInfo.InvariantCulture)
    End Function
End Class
End Namespace
