' Holds the request-building code shared by the platform traits; every request built in this class
' is text sent through the motor's Connection, made of an opcode, then ",1", then comma-separated
' fields. Subclasses supply the members declared MustOverride, and the Overridable methods here
' can be replaced per platform. Group and velocity jogging share one start path: BeginGroupJog or
' BeginVelocityJog runs the subclass's SendBeginVelocityJogSequence with its own opcode, and
' FinishInitingGroupJog later sends the subclass's finishing request.
Imports ZENLETIX.Logging

Namespace MotorStates.MotionTraits

Public MustInherit Class CommonPlatformMotionTrait
    Implements IPlatformMotionTrait

    ' These methods are implemented identifically on both platforms.  
    ' Move all of the duplicate code here.


    ' ErrorStates

    Protected _motor As Motor

    Public MustOverride ReadOnly Property IsPositionError() As Boolean _
            Implements IPlatformMotionTrait.IsPositionError
    ''' <summary>
    ''' Each member declared MustOverride here is implemented by each subclass, such as
    ''' LM629MotionTrait and PMDMotionTrait.
    ''' </summary>
    Public MustOverride Sub ClearPositionError() _
        Implements IPlatformMotionTrait.ClearPositionError
    Public MustOverride Sub LoadTrajectoryWithAnotherRunning(move As Movements.MotorMovement) _
        Implements IPlatformMotionTrait.LoadTrajectoryWithAnotherRunning
    Public MustOverride Sub UpdateSpeed(accel As Double, decel As Double, speed As Double, targetPosition As Double) _
        Implements IPlatformMotionTrait.UpdateSpeed
    Public MustOverride Function GenerateTrajectoryWithAnotherLoaded(ByVal position As Double, ByVal speed As Double, _
        ByVal accel As Double, ByVal decel As Double) As String _
        Implements IPlatformMotionTrait.GenerateTrajectoryWithAnotherLoaded
    Public MustOverride Sub SwitchToManualControl() _
        Implements IPlatformMotionTrait.SwitchToManualControl
    Public MustOverride Sub GroupJogNoAccel(direction As Integer, _
            newSpeed As Double) Implements IPlatformMotionTrait.GroupJogNoAccel
    Public MustOverride Function GetGroupJogNoAccelMessage(direction As Integer, _
            newSpeed As Double) As String Implements IPlatformMotionTrait.GetGroupJogNoAccelMessage
    Public MustOverride Sub VelocityJogNoAccel(direction As Integer, _
            newSpeed As Double) Implements IPlatformMotionTrait.VelocityJogNoAccel
    Public MustOverride Function GetVelocityJogNoAccelMessage(direction As Integer, _
            newSpeed As Double) As String Implements IPlatformMotionTrait.GetVelocityJogNoAccelMessage
    Protected MustOverride Sub SendBeginVelocityJogSequence(jogOpcode As String, _
        direction As Integer, accel As Double)
    Public MustOverride Function GetFinishInitingGroupJogMessage() As String _
        Implements IPlatformMotionTrait.GetFinishInitingGroupJogMessage

    Public Sub New(motor As Motor)
        Me._motor = motor
    End Sub

    ' MotionType

    Public Overridable Sub LoadTrajectory(ByVal move As Movements.MotorMovement) Implements IPlatformMotionTrait.LoadTrajectory
        Dim accel As Double = move.Acceleration
        Dim decel As Double = move.Deceleration
        ' Example: Speed 10 with scaling factor 2 gives 20, which is lowered to _motor.Speed.Max
        ' when above it and raised to 0 when negative; only this clamped value is sent, while the
        ' log below shows the unscaled move.Speed.
        Dim speed As Double = move.Speed * move.GetMotorSpeedScalingFactor()
        If (speed < 0) Then speed = 0
        If (speed > _motor.Speed.Max) Then speed = _motor.Speed.Max
        ' Field order is accel, speed, position, decel, then a fixed 0; GenerateTrajectory and
        ' PMD's running-trajectory and speed-update requests use the same order.
        Dim message As String = MotorOpcodes.LOAD_TRAJECTORY & ",1," _
            & _motor.Speed.ConvertAccelToMotorUnits(accel) & "," _
            & _motor.Speed.ConvertSpeedToMotorUnits(speed) & "," _
            & _motor.Position.ConvertPositionToMotorUnits(move.Position.Value) & "," _
            & _motor.Speed.ConvertAccelToMotorUnits(decel) & ",0"
        _motor.Connection.IssueRequestNow(message)
        ActivityLog.LogInfo(_motor.ToString(), String.Format("Move {0} loaded {1} {2}/s for speed {3} {4}/s^2 for acel and {5} {6}/s^2 for decl", New Object() {move.Name, move.Speed, _motor.Position.Units, move.Acceleration, _motor.Position.Units, move.Deceleration, _motor.Position.Units}))
    End Sub

    ''' <summary>
    ''' Builds the same request as LoadTrajectory from raw values without scaling or clamping the
    ''' speed, and returns it instead of sending it.
    ''' </summary>
    Public Overridable Function GenerateTrajectory(position As Double, speed As Double, accel As Double, decel As Double) As String Implements IPlatformMotionTrait.GenerateTrajectory
        Return MotorOpcodes.LOAD_TRAJECTORY & ",1," _
            & _motor.Speed.ConvertAccelToMotorUnits(accel) & "," _
            & _motor.Speed.ConvertSpeedToMotorUnits(speed) & "," _
            & _motor.Position.ConvertPositionToMotorUnits(position) & "," _
            & _motor.Speed.ConvertAccelToMotorUnits(decel) & ",0"
    End Function

    ''' <summary>
    ''' Defaults to a full ClearPositionError; PMDMotionTrait overrides it to send nothing.
    ''' </summary>
    Public Overridable Sub ClearPositionErrorWhileRunning() Implements IPlatformMotionTrait.ClearPositionErrorWhileRunning
        ClearPositionError()
    End Sub

    Public Overridable Sub LoadPositionError() Implements IPlatformMotionTrait.LoadPositionError
        ' With AbortOnPositionError set, the plain position-error load is sent, otherwise the
        ' interrupt variant; both carry MaxErrorInMotorUnits.
        If (_motor.Position.AbortOnPositionError) Then
            _motor.Connection.IssueRequestNow(MotorOpcodes.LOAD_POSITION_ERROR & ",1," & _motor.Position.MaxErrorInMotorUnits)
        Else
            _motor.Connection.IssueRequestNow( _
                MotorOpcodes.LOAD_POSITION_ERROR_INTERRUPT & ",1," & _motor.Position.MaxErrorInMotorUnits)
        End If
        ' The log converts the motor-unit limit back to user units next to the requested MaxError,
        ' so any rounding from the conversion shows up.
        ActivityLog.LogInfo(_motor.ToString(), String.Format("Loaded {0} for position error. User wanted {1}", _motor.Position.ConvertPositionToUserUnitsNoOffset(_motor.Position.MaxErrorInMotorUnits), _motor.Position.MaxError))
    End Sub

    Public Overridable Sub LoadPIDFilter() Implements IPlatformMotionTrait.LoadPIDFilter
        ' This method does not set FilterLoaded, so each call resends both requests while the flag
        ' stays False.
        If _motor.PidTuning.FilterLoaded Then Return

        Dim message As String = MotorOpcodes.LOAD_FILTER & ",1," & _motor.PidTuning.DSampling.ToString() & "," & _motor.PidTuning.PGain.ToString() _
            & "," & _motor.PidTuning.IGain.ToString() & "," & _motor.PidTuning.DGain.ToString() _
            & "," & _motor.PidTuning.ILimit.ToString() & ",65535,0,0"
        _motor.Connection.IssueRequestNow(message)

        _motor.Connection.IssueRequestNow(MotorOpcodes.UPDATE_FILTER & ",1")
    End Sub

    Public Overridable Sub EnableAxis() Implements IPlatformMotionTrait.EnableAxis
        _motor.Connection.IssueRequestNow(MotorOpcodes.ENABLE_AXIS & ",1")
    End Sub

    Public Overridable Sub StartMotion() Implements IPlatformMotionTrait.StartMotion
        _motor.Connection.IssueRequestNow(MotorOpcodes.START_MOTION & ",1")
    End Sub

    Public Overridable Sub KillAxis() Implements IPlatformMotionTrait.KillAxis
        _motor.Connection.IssueRequestNow(MotorOpcodes.KILL & ",1")
    End Sub

    Public Overridable Sub DisableAxis() Implements IPlatformMotionTrait.DisableAxis
        _motor.Connection.IssueRequestNow(MotorOpcodes.DISABLE_AXIS & ",1")
    End Sub

    Public Overridable Sub SoftStop() Implements IPlatformMotionTrait.SoftStop
        ' Sends whatever GenerateSoftStopMessage builds, so a platform override of that function
        ' also changes this request.
        _motor.Connection.IssueRequestNow(GenerateSoftStopMessage())
    End Sub

    Public Overridable Function GenerateSoftStopMessage() As String Implements IPlatformMotionTrait.GenerateSoftStopMessage
        Return MotorOpcodes.SOFT_STOP & ",1"
    End Function

    Public Overridable Sub EnableGroupMotion() Implements IPlatformMotionTrait.EnableGroupMotion
        ' The trailing field is 1 here and 0 in DisableGroupMotion; enabling also resets the
        ' motor's group status.
        _motor.Connection.IssueRequestNow(MotorOpcodes.ENABLE_GROUP_MOTION & ",1,1")
        _motor.ResetGroupStatus()
    End Sub

    Public Overridable Sub DisableGroupMotion() Implements IPlatformMotionTrait.DisableGroupMotion
        _motor.Connection.IssueRequestNow(MotorOpcodes.ENABLE_GROUP_MOTION & ",1,0")
    End Sub

    Public Overridable Sub BeginGroupJog(direction As Integer, accel As Double) Implements IPlatformMotionTrait.BeginGroupJog
        ' Both jog starts share SendBeginVelocityJogSequence and differ only in the opcode passed.
        SendBeginVelocityJogSequence(MotorOpcodes.GROUP_JOG, direction, accel)
    End Sub

    Public Overridable Sub BeginVelocityJog(direction As Integer, accel As Double) Implements IPlatformMotionTrait.BeginVelocityJog
        SendBeginVelocityJogSequence(MotorOpcodes.VELOCITY_JOG, direction, accel)
    End Sub

    Public Overridable Sub FinishInitingGroupJog() Implements IPlatformMotionTrait.FinishInitingGroupJog
        ' The finishing request comes from GetFinishInitingGroupJogMessage, so it differs by
        ' platform; LM629MotionTrait replaces this method with StartMotion.
        _motor.Connection.IssueRequestNow(GetFinishInitingGroupJogMessage())
    End Sub

End Class

End Namespace
