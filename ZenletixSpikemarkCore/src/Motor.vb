#Region " Imports "

Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore.MotorStates
Imports Zenletix.SpikemarkCore.StagehandHardware
Imports Zenletix.SpikemarkCore.SpikemarkActions

#End Region

''' <summary>
''' One motor axis on a stagehand. Commands and network events are passed to the current
''' MotorState, which decides what each of them does in the present operating state. Commands go
''' out as "opcode,axis,..." requests; each reply carries the opcode in field 0 and is handed to
''' the response handler registered for it, which reports to the state (the End half of each
''' Begin/End pair) or updates position, speed, faults and load cell from the status.
''' </summary>
<ExposeToAction()>
Public Class Motor

    Inherits Stagehand
    Implements IMotionParameterProvider

    ''' <summary>
    ''' A way of resetting the drive behind a motor; DriveResetMethods holds one per method.
    ''' </summary>
    Public Delegate Sub ResetDrive(ByVal m As Motor)

    ''' <summary>
    ''' Each state is built once in InitMotorStates and reused. The states compare the current
    ''' state against these instances by reference, so a state must never be replaced with a new
    ''' object.
    ''' </summary>
    Private ReadOnly _states As New Dictionary(Of MotorState.MotorStateEnum, MotorState)
    Private _state As MotorState
    Private _responseHandlers As Dictionary(Of String, ResponseHandler)
    Private ReadOnly _handlingResponse As New Threading.ThreadLocal(Of Boolean)
    Private ReadOnly _deferredResponses As New Threading.ThreadLocal(Of Queue(Of String()))(Function() New Queue(Of String()))
    Private _ConnectionPoller As ConnectionPoller

    Protected _position As Position
    Protected _faults As Faults
    Protected _speed As Speed
    Protected _loadCell As LoadCell
    Private ReadOnly _pidTuning As PIDTuning
    Private _scenery As Scenery
    Private _drive As Drive

    Private ReadOnly _detailStatus As New MotorDetailStatus
    Private ReadOnly _eventStatus As New MotorEventStatus
    Private ReadOnly _activityStatus As New MotorActivityStatus
    Private ReadOnly _operatingModeStatus As New MotorOperatingModeStatus

    Private _groupStatus As Integer = MotorEnums.GroupStatuses.GroupOk
    Private _softStopTime As Double = 2.0
    Private _strictTimingMode As Boolean = False
    Private _isZeroSpeedBrakeRelease As Boolean = False
    Private _simulatingHardwareVersion As String = StagehandHardwareInfo.ASYMMETRIC_ACCEL_DECEL_HARDWARE_VERSION
    Private _resetMethodEnum As DriveResetMethods.DriveResetMethodEnum = DriveResetMethods.DriveResetMethodEnum.ResetDisabled
    Private _axisType As AxisTypes = AxisTypes.DeckWinch
    Private _isClockwiseRotation As Boolean = False
    Private _allowedToJog As Boolean = True

    Public Sub New(ByVal id As Guid)
        Me.New()
        _guid = id
    End Sub

    ''' <summary>
    ''' The states exist before the parts are built, since every part reads the current state
    ''' through its delegate. The poller starts on the motor's first connection; IsSimulating
    ''' later points it at the current Connection.
    ''' </summary>
    Public Sub New()

        MyBase.New("Motor", New Connection)

        InitMotorStates()
        _state = _states(MotorState.MotorStateEnum.Disconnected)

        _position = New Position(Me, Function() State)
        _faults = New Faults(Function() State)
        _speed = New Speed(Me, Function() State)
        _loadCell = New LoadCell(Me, Function() State)
        _pidTuning = New PIDTuning(Function() HardwareInfo.MajorHardwareVersion, AddressOf ReloadPIDFilter, AddressOf GetName)
        _scenery = New Scenery(AddressOf GetName)
        _drive = New Drive(AddressOf IssueDriveRequest)

        InitResponseHandlers()
        pk = New MotorHardwareVersionUnknownInfo(Me)

        ConnectionPoller = New ConnectionPoller(Connection, AddressOf GetPollingRequests)
        AddHandler ConnectionPoller.PropertyChanged, AddressOf HandleConnectionPollerPropertyChanged

        AddHandler _position.IsDirtyChanged, AddressOf PartIsDirtyChanged
        AddHandler _speed.IsDirtyChanged, AddressOf PartIsDirtyChanged
        AddHandler _loadCell.IsDirtyChanged, AddressOf PartIsDirtyChanged
        AddHandler _pidTuning.IsDirtyChanged, AddressOf PartIsDirtyChanged
        AddHandler _scenery.IsDirtyChanged, AddressOf PartIsDirtyChanged

    End Sub

#Region "Properties"

    Public Overrides ReadOnly Property StagehandType As StagehandTypes
        Get
            Return StagehandTypes.Motor
        End Get
    End Property

    Public Property ConnectionPoller As ConnectionPoller
        Get
            Return _ConnectionPoller
        End Get
        Set(ByVal value As ConnectionPoller)
            _ConnectionPoller = value
        End Set
    End Property

    Public Overrides Property HardwareInfo As StagehandHardwareInfo
        Get
            Return pk
        End Get
        Set(ByVal value As StagehandHardwareInfo)
            If value IsNot pk Then
                pk = value
                NotifyPropertyChanged("HardwareInfo")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Setting a different state object raises State; the movements on this motor follow it.
    ''' </summary>
    Public Overridable Property State As MotorState
        Get
            Return _state
        End Get
        Set(ByVal value As MotorState)
            If value IsNot _state Then
                Dim oldState As MotorState = _state
                _state = value
                ActivityLog.LogInfo(Me, $"State changed from {oldState?.StateName} to {value?.StateName}")
                NotifyPropertyChanged("State")
            End If
        End Set
    End Property

    Public ReadOnly Property States As Dictionary(Of MotorState.MotorStateEnum, MotorState)
        Get
            Return _states
        End Get
    End Property

    Public Overridable ReadOnly Property Position As Position
        Get
            Return _position
        End Get
    End Property

    Public Overridable ReadOnly Property Faults As Faults
        Get
            Return _faults
        End Get
    End Property

    Public Overridable ReadOnly Property Speed As Speed
        Get
            Return _speed
        End Get
    End Property

    ''' <summary>
    ''' The speed, acceleration and deceleration of the movement the motor runs now; calculated
    ''' spikes use them to leave room to stop.
    ''' </summary>
    Public Property MotionParameters As IMotionParameters Implements IMotionParameterProvider.MotionParameters
        Get
            Return CurrentMovement
        End Get
        Set(ByVal value As IMotionParameters)
            CurrentMovement = TryCast(value, Movements.Movement)
        End Set
    End Property

    Public Property CurrentSpeed As Double Implements IMotionParameterProvider.CurrentSpeed
        Get
            Return Speed.Value
        End Get
        Set(ByVal value As Double)
            Speed.Value = value
        End Set
    End Property

    Public Overridable ReadOnly Property LoadCell As LoadCell
        Get
            Return _loadCell
        End Get
    End Property

    Public ReadOnly Property PidTuning As PIDTuning
        Get
            Return _pidTuning
        End Get
    End Property

    <ExposeToAction(ExposeMembersOnly:=True)>
    Public Property Scenery As Scenery
        Get
            Return _scenery
        End Get
        Set(ByVal value As Scenery)
            If value IsNot _scenery Then
                If _scenery IsNot Nothing Then RemoveHandler _scenery.IsDirtyChanged, AddressOf PartIsDirtyChanged
                _scenery = value
                If _scenery IsNot Nothing Then AddHandler _scenery.IsDirtyChanged, AddressOf PartIsDirtyChanged
                NotifyPropertyChanged("Scenery")
            End If
        End Set
    End Property

    Public Property Drive As Drive
        Get
            Return _drive
        End Get
        Set(ByVal value As Drive)
            If value IsNot _drive Then
                _drive = value
                NotifyPropertyChanged("Drive")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The motion controller's status byte (trajectory complete, position error, motor off).
    ''' </summary>
    Public ReadOnly Property DetailStatus As MotorDetailStatus
        Get
            Return _detailStatus
        End Get
    End Property

    Public ReadOnly Property EventStatus As MotorEventStatus
        Get
            Return _eventStatus
        End Get
    End Property

    Public ReadOnly Property ActivityStatus As MotorActivityStatus
        Get
            Return _activityStatus
        End Get
    End Property

    ''' <summary>
    ''' One of MotorEnums.GroupStatuses: how group motion stands for this motor.
    ''' </summary>
    Public Property GroupStatus As Integer
        Get
            Return _groupStatus
        End Get
        Set(ByVal value As Integer)
            If value <> _groupStatus Then
                _groupStatus = value
                NotifyPropertyChanged("GroupStatus")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Seconds a soft stop takes to bring the motor to rest.
    ''' </summary>
    Public Property SoftStopTime As Double
        Get
            Return _softStopTime
        End Get
        Set(ByVal value As Double)
            If Not Doubles.AreEqual(value, _softStopTime, 0.001) Then
                _softStopTime = value
                NotifyPropertyChanged("SoftStopTime")
                IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' With strict timing a run ends when its trajectory ends; otherwise when the motor is within
    ''' the position tolerance of the target.
    ''' </summary>
    Public Property StrictTimingMode As Boolean
        Get
            Return _strictTimingMode
        End Get
        Set(ByVal value As Boolean)
            If value <> _strictTimingMode Then
                _strictTimingMode = value
                NotifyPropertyChanged("StrictTimingMode")
                IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' True while the stagehand holds the motor at zero speed with the brake released, so an
    ''' ended motion is not killed.
    ''' </summary>
    Public ReadOnly Property IsZeroSpeedBrakeRelease As Boolean
        Get
            Return _isZeroSpeedBrakeRelease
        End Get
    End Property

    ''' <summary>
    ''' The hardware version a simulated motor stands for: StagehandHardwareInfo's symmetric or
    ''' asymmetric acceleration version. A simulating motor takes its hardware info from this.
    ''' </summary>
    Public Property SimulatingHardwareVersion As String
        Get
            Return _simulatingHardwareVersion
        End Get
        Set(ByVal value As String)
            If value <> _simulatingHardwareVersion Then
                _simulatingHardwareVersion = value
                NotifyPropertyChanged("SimulatingHardwareVersion")
                IsDirty = True
                If IsSimulating AndAlso Connection.Status = ConnectionState.Connected Then
                    RequestHardwareVersion()
                End If
            End If
        End Set
    End Property

    Public Property ResetMethodEnum As DriveResetMethods.DriveResetMethodEnum
        Get
            Return _resetMethodEnum
        End Get
        Set(ByVal value As DriveResetMethods.DriveResetMethodEnum)
            If value <> _resetMethodEnum Then
                _resetMethodEnum = value
                NotifyPropertyChanged("ResetMethodEnum")
                IsDirty = True
            End If
        End Set
    End Property

    Public ReadOnly Property ResetMethod As ResetDrive
        Get
            Return DriveResetMethods.DriveResetDictionary(ResetMethodEnum)
        End Get
    End Property

    Public Property AxisType As AxisTypes
        Get
            Return _axisType
        End Get
        Set(ByVal value As AxisTypes)
            If value <> _axisType Then
                _axisType = value
                NotifyPropertyChanged("AxisType")
                IsDirty = True
            End If
        End Set
    End Property

    Public Property IsClockwiseRotation As Boolean
        Get
            Return _isClockwiseRotation
        End Get
        Set(ByVal value As Boolean)
            If value <> _isClockwiseRotation Then
                _isClockwiseRotation = value
                NotifyPropertyChanged("IsClockwiseRotation")
                IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Whether this motor may be jogged on its own while it belongs to a group.
    ''' </summary>
    Public Property AllowedToJog As Boolean
        Get
            Return _allowedToJog
        End Get
        Set(ByVal value As Boolean)
            If value <> _allowedToJog Then
                _allowedToJog = value
                NotifyPropertyChanged("AllowedToJog")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Incremental jogging moves to IncrementalJogStartPosition + IncrementalJogIncrementAmount.
    ''' </summary>
    Public Property IncrementalJogStartPosition As Double
    Public Property IncrementalJogIncrementAmount As Double

    ''' <summary>
    ''' Active is worked out from the current state rather than a stored flag. The setter only
    ''' asks the state to switch and does nothing when the value already matches.
    ''' </summary>
    Public Overrides Property Active As Boolean
        Get
            Return Not State.IsInactive
        End Get
        Set(ByVal value As Boolean)
            If value <> Active Then
                If value Then
                    State.SetActive()
                Else
                    State.SetInactive()
                End If
                NotifyPropertyChanged("Active")
            End If
        End Set
    End Property

    Public ReadOnly Property IsInactive As Boolean
        Get
            Return State.IsInactive
        End Get
    End Property

    Public Overrides ReadOnly Property IsFaulted As Boolean
        Get
            Return State.IsFaulted
        End Get
    End Property

    Public Overrides ReadOnly Property IsRunning As Boolean
        Get
            Return State.IsRunning
        End Get
    End Property

    Public Overrides ReadOnly Property IsComplete As Boolean
        Get
            Return State.IsComplete
        End Get
    End Property

    Public Overrides ReadOnly Property IsLoaded As Boolean
        Get
            Return State.IsLoaded
        End Get
    End Property

    Public Overrides ReadOnly Property IsIdle As Boolean
        Get
            Return State.IsIdle
        End Get
    End Property

    Public ReadOnly Property IsSoftStoppingState As Boolean
        Get
            Return State Is States(MotorState.MotorStateEnum.SoftStopping)
        End Get
    End Property

    Public ReadOnly Property IsRunningForward As Boolean
        Get
            Return State Is States(MotorState.MotorStateEnum.RunningFwdStrictTiming) OrElse
                State Is States(MotorState.MotorStateEnum.RunningFwdStrictTimingWithAnotherLoaded) OrElse
                State Is States(MotorState.MotorStateEnum.RunningFwdTargetTolerance) OrElse
                State Is States(MotorState.MotorStateEnum.RunningFwdTargetToleranceWithAnotherLoaded) OrElse
                State Is States(MotorState.MotorStateEnum.MoveToPositionFwd)
        End Get
    End Property

    Public ReadOnly Property IsRunningReverse As Boolean
        Get
            Return State Is States(MotorState.MotorStateEnum.RunningRevStrictTiming) OrElse
                State Is States(MotorState.MotorStateEnum.RunningRevStrictTimingWithAnotherLoaded) OrElse
                State Is States(MotorState.MotorStateEnum.RunningRevTargetTolerance) OrElse
                State Is States(MotorState.MotorStateEnum.RunningRevTargetToleranceWithAnotherLoaded) OrElse
                State Is States(MotorState.MotorStateEnum.MoveToPositionRev)
        End Get
    End Property

    Public ReadOnly Property IsRunningWithAnotherMovementLoaded As Boolean
        Get
            Return State.IsRunning AndAlso State.IsLoaded
        End Get
    End Property

    Public ReadOnly Property IsRunningWithoutAnotherMovementLoaded As Boolean
        Get
            Return State.IsRunning AndAlso Not State.IsLoaded
        End Get
    End Property

    ''' <summary>
    ''' The poller gets the current Connection on every set. When simulating, Connection is a
    ''' SimConnection; a simulated motor is attached to it unless it has one already, so setting
    ''' True again keeps the simulated position. Leaving the simulation tells the state the link
    ''' closed, since the new connection is not open yet.
    ''' </summary>
    Public Overrides Property IsSimulating As Boolean
        Get
            Return MyBase.IsSimulating
        End Get
        Set(ByVal value As Boolean)
            MyBase.IsSimulating = value
            ConnectionPoller.Connection = Connection
            If IsSimulating Then
                Dim simConnection = DirectCast(Connection, Simulation.Connection.SimConnection)
                If simConnection.Simulator Is Nothing Then
                    simConnection.Simulator = New Simulation.Stagehand.Motor.MotorSim
                End If
                Connection.Connect()
            ElseIf Connection.Status <> ConnectionState.Connected Then
                State.NetworkClosed()
            End If
        End Set
    End Property

#End Region

#Region "Commands"

    Public Overrides Sub LoadMovement(ByVal move As Movements.Movement)
        State.BeginLoadMovement(move)
    End Sub

    Public Overrides Sub UnloadMovement(ByVal move As Movements.Movement)
        State.BeginUnloadMovement(move)
    End Sub

    ''' <summary>
    ''' Only the movement that is loaded can be run; any other is logged and nothing is sent. A
    ''' running motor with another movement loaded runs that one when it arrives.
    ''' </summary>
    Public Overrides Sub RunMovement(ByVal move As Movements.Movement)
        If move Is LoadedMovement Then
            State.BeginRunMovement()
        Else
            ActivityLog.LogError(Me, "Tried to run a movement that wasn't loaded.")
        End If
    End Sub

    ''' <summary>
    ''' Quick cues load and run their movement through the same states as a cue does.
    ''' </summary>
    Public Sub LoadQuickMovement(ByVal move As Movements.Movement)
        LoadMovement(move)
    End Sub

    Public Sub RunQuickMovement(ByVal move As Movements.Movement)
        RunMovement(move)
    End Sub

    ''' <summary>
    ''' Moves to position at the default speed and acceleration, outside any cue. A target past a
    ''' soft limit is refused: the motor stays where it is.
    ''' </summary>
    Public Sub MoveToPosition(ByVal newPosition As Double)
        State.BeginMoveToPosition(newPosition)
    End Sub

    ''' <summary>
    ''' The group steps its motors together from standstill, so each step carries its
    ''' acceleration.
    ''' </summary>
    Public Sub MoveToPositionAsGroup(ByVal newPosition As Double)
        State.BeginMoveToPosition(newPosition, True)
    End Sub

    <ExposeToAction(DisplayName:="Soft Stop")>
    Public Overrides Sub SoftStop()
        State.BeginSoftStop()
    End Sub

    <ExposeToAction(DisplayName:="CAT1 Stop")>
    Public Overrides Sub CAT1Stop()
        State.BeginCAT1Stop()
    End Sub

    ''' <summary>
    ''' Brings the axis to rest along the soft stop ramp; the states decide what comes after.
    ''' </summary>
    Public Sub AbortMotion()
        HardwareInfo.PlatformMotionTrait.SoftStop()
        DetailStatus.SetTrajectoryToIncomplete()
    End Sub

    ''' <summary>
    ''' Stops the axis at once: the motion is killed and the axis disabled.
    ''' </summary>
    Public Sub AbortMotionFast()
        HardwareInfo.PlatformMotionTrait.KillAxis()
        HardwareInfo.PlatformMotionTrait.DisableAxis()
    End Sub

    Public Sub SetManualMode()
        State.BeginManualMode()
    End Sub

    Public Sub SetAutoMode()
        State.BeginAutoMode()
    End Sub

    ''' <summary>
    ''' Takes a paddle speed (0 to 255, 128 is stop), shapes it and sends it as the manual speed.
    ''' Returns the speed that was sent.
    ''' </summary>
    Public Function SetNonLinearManualSpeed(ByVal newSpeed As Integer) As Integer
        Dim speed As Integer = CalculateNonLinearSpeed(newSpeed)
        State.BeginManualSpeed(speed)
        Return speed
    End Function

    ''' <summary>
    ''' Shapes a paddle speed (0 to 255 around 128) so small deflections give fine control: the
    ''' deflection is squared and then placed between the motor's minimum and maximum jogging
    ''' percentage. For example, with 0 and 100 percent, 255 stays 255 and 192 becomes 160.
    ''' </summary>
    Public Overridable Function CalculateNonLinearSpeed(ByVal newSpeed As Integer) As Integer
        Const ZERO_SPEED As Integer = 128
        Const FULL_DEFLECTION As Double = 127
        Dim deflection As Integer = newSpeed - ZERO_SPEED
        If deflection = 0 Then Return ZERO_SPEED
        Dim fraction As Double = Math.Min(Math.Abs(deflection) / FULL_DEFLECTION, 1.0)
        Dim percent As Double = Speed.MinJoggingPercentage + fraction * fraction * (Speed.MaxJoggingPercentage - Speed.MinJoggingPercentage)
        Dim magnitude As Integer = CInt(Math.Round(percent / 100.0 * FULL_DEFLECTION))
        Return If(deflection > 0, ZERO_SPEED + magnitude, ZERO_SPEED - magnitude)
    End Function

    Public Sub StartVelocityJog(ByVal direction As Integer, ByVal accel As Double)
        State.BeginVelocityJog(direction, accel)
    End Sub

    Public Sub ChangeVelocityJogSpeed(ByVal direction As Integer, ByVal newSpeed As Double)
        State.BeginChangeVelocityJogSpeed(direction, newSpeed)
    End Sub

    Public Sub EndVelocityJog()
        State.AbortVelocityJog()
    End Sub

    Public Sub StartGroupJog(ByVal direction As Integer, ByVal accel As Double)
        State.BeginGroupJog(direction, accel)
    End Sub

    Public Sub EndGroupJog()
        State.AbortGroupJog()
    End Sub

    Public Sub EnableGroupMotion()
        State.EnableGroupMotion()
    End Sub

    Public Sub DisableGroupMotion()
        State.DisableGroupMotion()
    End Sub

    ''' <summary>
    ''' Takes the motor out of group motion when its group faults: group motion is switched off
    ''' and the motor soft stopped.
    ''' </summary>
    Public Sub EndGroupMotion()
        State.DisableGroupMotion()
        State.BeginSoftStop()
    End Sub

    Public Sub ResetGroupStatus()
        GroupStatus = MotorEnums.GroupStatuses.GroupOk
    End Sub

    <ExposeToAction(DisplayName:="Reset")>
    Public Overrides Sub Reset()
        State.BeginReset()
    End Sub

    Public Overloads Sub Reset(ByVal method As ResetDrive)
        method.Invoke(Me)
    End Sub

    ''' <summary>
    ''' A simulated motor stands for the hardware version SimulatingHardwareVersion names; real
    ''' hardware tells its version in the status reply this asks for.
    ''' </summary>
    Public Sub RequestHardwareVersion()
        If IsSimulating Then
            Dim version As Integer
            If Integer.TryParse(SimulatingHardwareVersion, version) Then
                SetHardwareVersion(version)
            End If
        End If
        RequestStatusUpdate()
    End Sub

    Public Sub RequestStatusUpdate()
        If Not String.IsNullOrEmpty(HardwareInfo.StatusOpcode) Then
            Connection.IssueRequestNow(HardwareInfo.StatusOpcode)
        End If
    End Sub

    Public Sub NotifySpeedChanged()
        NotifyPropertyChanged("Speed")
    End Sub

    Public Function GetSpikeByID(ByVal id As Guid) As Spikes.Spike
        Return Spikes.FirstOrDefault(Function(s) s.ID = id)
    End Function

    ''' <summary>
    ''' Takes away the movement a move-to-position dialog left behind: its cue number is
    ''' Double.MinValue.
    ''' </summary>
    Public Sub RemoveTheMTSMove()
        For Each move In _movements.Where(Function(m) m.ID = Double.MinValue).ToList()
            _movements.Remove(move)
        Next
    End Sub

    ''' <summary>
    ''' Sets the motor up as a revolve turning diameter, driven by a wheel of pitchDiameter on an
    ''' encoder of ppr counts per turn: positions in degrees.
    ''' </summary>
    Public Sub ConfigureAsRevolver(ByVal diameter As Integer, ByVal ppr As Double, ByVal pitchDiameter As Double)
        AxisType = AxisTypes.Rotator
        Scenery.WagonStyle = WagonType.turntable
        Position.Units = PositionUnits.degrees
        Position.Scale = ppr * diameter / pitchDiameter / 360.0
    End Sub

    ''' <summary>
    ''' The speed a move from startPosition to targetPosition may have in the speed limited zone it
    ''' heads into: the forward zone speed going forward, the reverse one going back.
    ''' </summary>
    Public Function GetSLZAbortSpeed(ByVal startPosition As Double, ByVal targetPosition As Double) As Double
        If targetPosition >= startPosition Then
            Return Speed.ForwardSLZSpeed
        End If
        Return Speed.ReverseSLZSpeed
    End Function

    ''' <summary>
    ''' Steps the move's trapezoidal profile in 50 ms steps and returns the time in milliseconds at
    ''' which it enters a speed limited zone faster than the zone allows, or -1 when it never does.
    ''' A zone with speed 0 is off.
    ''' </summary>
    Public Function GetSLZAbortTimeMS(ByVal startPosition As Double, ByVal targetPosition As Double, ByVal speed As Double, ByVal accel As Double, ByVal decel As Double) As Double
        Const STEP_MS As Double = 50.0
        Dim zoneSpeed As Double = GetSLZAbortSpeed(startPosition, targetPosition)
        If zoneSpeed <= 0 OrElse speed <= 0 OrElse accel <= 0 OrElse decel <= 0 Then Return -1
        Dim forward As Boolean = targetPosition >= startPosition
        Dim distance As Double = Math.Abs(targetPosition - startPosition)
        Dim travelled As Double = 0
        Dim velocity As Double = 0
        Dim t As Double = 0
        Dim dt As Double = STEP_MS / 1000.0
        While travelled < distance
            Dim stoppingDistance As Double = velocity * velocity / (2 * decel)
            If distance - travelled <= stoppingDistance Then
                velocity = Math.Max(velocity - decel * dt, 0)
            Else
                velocity = Math.Min(velocity + accel * dt, speed)
            End If
            If velocity <= 0 Then Exit While
            travelled = Math.Min(travelled + velocity * dt, distance)
            t += STEP_MS
            Dim position As Double = If(forward, startPosition + travelled, startPosition - travelled)
            Dim inZone As Boolean = If(forward, position > Me.Speed.ForwardSLZPosition, position < Me.Speed.ReverseSLZPosition)
            If inZone AndAlso velocity > zoneSpeed Then
                Return t
            End If
        End While
        Return -1
    End Function

    ''' <summary>
    ''' Only a Motor argument is copied. Without copyIpAddress the copy gets the name with " -
    ''' Copy" and keeps its own address.
    ''' </summary>
    Public Overrides Sub CopyFrom(ByVal stagehandToCopy As Stagehand, Optional ByVal copyIpAddress As Boolean = False)
        Dim m As Motor = TryCast(stagehandToCopy, Motor)
        If m Is Nothing Then Return
        Me.Name = m.Name
        If copyIpAddress = False Then
            Me.Name = String.Format("{0} - Copy", Me.Name)
        End If
        Me.Connection.IsAutoReconnect = m.Connection.IsAutoReconnect
        If copyIpAddress Then
            Me.Connection.Address = m.Connection.Address
        End If
        Me.FwdLabel = m.FwdLabel
        Me.RevLabel = m.RevLabel
        Me.StrictTimingMode = m.StrictTimingMode
        Me.SoftStopTime = m.SoftStopTime
        Me.AxisType = m.AxisType
        Me.IsClockwiseRotation = m.IsClockwiseRotation
        Me.SimulatingHardwareVersion = m.SimulatingHardwareVersion
        Me.ResetMethodEnum = m.ResetMethodEnum

        Position.Scale = m.Position.Scale
        Position.Units = m.Position.Units
        Position.MaxForward = m.Position.MaxForward
        Position.MinReverse = m.Position.MinReverse
        Position.Tolerance = m.Position.Tolerance
        Position.AbortOnPositionError = m.Position.AbortOnPositionError
        Position.MaxError = m.Position.MaxError
        Position.LagTime = m.Position.LagTime

        Speed.Max = m.Speed.Max
        Speed.DefaultValue = m.Speed.DefaultValue
        Speed.DefaultAccel = m.Speed.DefaultAccel
        Speed.DefaultDecel = m.Speed.DefaultDecel
        Speed.MaxJoggingPercentage = m.Speed.MaxJoggingPercentage
        Speed.MinJoggingPercentage = m.Speed.MinJoggingPercentage
        Speed.ForwardSLZSpeed = m.Speed.ForwardSLZSpeed
        Speed.ForwardSLZPosition = m.Speed.ForwardSLZPosition
        Speed.ReverseSLZSpeed = m.Speed.ReverseSLZSpeed
        Speed.ReverseSLZPosition = m.Speed.ReverseSLZPosition

        PidTuning.PGain = m.PidTuning.PGain
        PidTuning.IGain = m.PidTuning.IGain
        PidTuning.DGain = m.PidTuning.DGain
        PidTuning.DSampling = m.PidTuning.DSampling
        PidTuning.ILimit = m.PidTuning.ILimit

        LoadCell.ChangeValues(m.LoadCell.ScalingFactor, m.LoadCell.OffsetFactor, m.LoadCell.UnderweightThreshold, m.LoadCell.OverweightThreshold, m.LoadCell.AuxWeightThreshold)
        LoadCell.Units = m.LoadCell.Units

        Scenery.WagonStyle = m.Scenery.WagonStyle
        Scenery.WagonSizeX = m.Scenery.WagonSizeX
        Scenery.WagonSizeY = m.Scenery.WagonSizeY
        Scenery.WagonSizeZ = m.Scenery.WagonSizeZ
        Scenery.PeriaktosSides = m.Scenery.PeriaktosSides
        Scenery.WagonOriginX = m.Scenery.WagonOriginX
        Scenery.WagonOriginY = m.Scenery.WagonOriginY
        Scenery.WagonOriginZ = m.Scenery.WagonOriginZ
        Scenery.WagonOrientationX = m.Scenery.WagonOrientationX
        Scenery.WagonOrientationY = m.Scenery.WagonOrientationY
        Scenery.WagonOrientationZ = m.Scenery.WagonOrientationZ
        Scenery.TrackOrientationX = m.Scenery.TrackOrientationX
        Scenery.TrackOrientationY = m.Scenery.TrackOrientationY
        Scenery.TrackOrientationZ = m.Scenery.TrackOrientationZ
        Scenery.WagonRotationClockwise = m.Scenery.WagonRotationClockwise
        CopySpikesFrom(m)
    End Sub

    ''' <summary>
    ''' Each spike is copied as a new one; a calculated spike keeps its kind and counts from this
    ''' motor's position.
    ''' </summary>
    Protected Sub CopySpikesFrom(ByVal m As Motor)
        For Each spk As Spikes.Spike In m.Spikes
            Dim copy As New Spikes.Spike(spk.Name, spk.Value)
            If TypeOf spk.ValueStrategy Is Spikes.CalculatedValueStrategy Then
                copy.ValueStrategy = CType(Activator.CreateInstance(spk.ValueStrategy.GetType(), Position, Me), Spikes.SpikeValueStrategy)
                copy.ValueStrategy.Factor = spk.ValueStrategy.Factor
                copy.ValueStrategy.Offset = spk.ValueStrategy.Offset
            End If
            Spikes.Add(copy)
        Next
    End Sub

    Public Overrides Function ToString() As String
        Return "Motor: " & Me.Name
    End Function

#End Region

#Region "Polling and connection"

    ''' <summary>Returns currently handled polling opcodes.</summary>
    ''' <returns>Array of opcode strings</returns>
    Public Function GetPollingRequests() As String()
        Return pk.PollingOpcodes
    End Function

    ''' <summary>
    ''' The drive's requests travel over the motor's current connection.
    ''' </summary>
    Private Sub IssueDriveRequest(ByVal msg As String)
        Connection.IssueRequestNow(msg)
    End Sub

    ''' <summary>
    ''' A changed gain goes to the controller at once while it is connected; otherwise it goes
    ''' with the next movement.
    ''' </summary>
    Private Sub ReloadPIDFilter()
        If Connection.Status = ConnectionState.Connected Then
            HardwareInfo.PlatformMotionTrait.LoadPIDFilter()
        End If
    End Sub

    ''' <summary>
    ''' Picks the hardware info for a major version. A new one is announced and, while connected,
    ''' gets the requests its hardware wants on first connection.
    ''' </summary>
    Private Sub SetHardwareVersion(ByVal major As Integer)
        If pk IsNot Nothing AndAlso pk.MajorHardwareVersion = major Then Return
        Dim info As StagehandHardwareInfo
        Select Case major
            Case 1
                info = New MotorHardwareVersion1Info(Me)
            Case 2
                info = New MotorHardwareVersion2Info(Me)
            Case 3
                info = New MotorHardwareVersion3Info(Me)
            Case 5
                info = New MotorHardwareVersion5Info(Me)
            Case 6
                info = New MotorHardwareVersion6Info(Me)
            Case 7
                info = New MotorHardwareVersion7Info(Me)
            Case 8
                info = New MotorHardwareVersion8Info(Me)
            Case Else
                info = New MotorHardwareVersionUnknownInfo(Me)
        End Select
        HardwareInfo = info
        ActivityLog.LogInfo(Me, $"Hardware is {info.Description}")
        If Connection.Status = ConnectionState.Connected Then
            For Each request As String In info.FirstConnectedOpcodes
                Connection.IssueRequestNow(request)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Disconnected and Errors are handled the same way: the state is told the link closed and
    ''' the switches become unknown.
    ''' </summary>
    Protected Overloads Overrides Sub OnNetworkStateChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        If sender Is Connection Then
            Select Case e.PropertyName
                Case "Status"
                    Select Case Connection.Status
                        Case ConnectionState.Connected
                            State.NetworkConnected()
                            ActivityLog.LogInfo(Me, "Established network connection.")
                        Case ConnectionState.Disconnected
                            State.NetworkClosed()
                            Faults.SetToUnknown()
                            ActivityLog.LogInfo(Me, "Closed network connection.")
                        Case ConnectionState.Errors
                            State.NetworkClosed()
                            Faults.SetToUnknown()
                            ActivityLog.LogInfo(Me, "Network connection errors.")
                    End Select
            End Select
            NotifyPropertyChanged("StagehandConnectionStateChanged")
        End If
    End Sub

    Private Sub HandleConnectionPollerPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "IsDirty" Then
            If ConnectionPoller.IsDirty = True And Me.IsDirty = False Then
                Me.IsDirty = True
            End If
        End If
    End Sub

    Private Sub PartIsDirtyChanged(ByVal sender As IPersistable)
        If sender.IsDirty Then
            Me.IsDirty = True
        End If
    End Sub

#End Region

#Region "Responses"

    ''' <summary>
    ''' Keys are the opcode in field 0 of a reply.
    ''' </summary>
    Private Sub InitResponseHandlers()
        _responseHandlers = New Dictionary(Of String, ResponseHandler)
        With _responseHandlers
            .Add(MotorOpcodes.FAST_STATUS, AddressOf ParseFastStatusResponse)
            .Add(MotorOpcodes.EXTENDED_FAST_STATUS, AddressOf ParseExtendedFastStatusResponse)
            .Add(MotorOpcodes.READ_ACTUAL_POSITION, AddressOf ParseActualPositionResponse)
            .Add(MotorOpcodes.READ_ACTUAL_VELOCITY, AddressOf ParseActualVelocityResponse)
            .Add(MotorOpcodes.LIMIT_STATUS, AddressOf ParseLimitStatusResponse)
            .Add(MotorOpcodes.READ_SIGNALS, AddressOf ParseIgnoredResponse)
            .Add(MotorOpcodes.LOAD_TRAJECTORY, AddressOf ParseLoadTrajectoryResponse)
            .Add(MotorOpcodes.LOAD_TRAJECTORY_WITHOUT_ACCEL, AddressOf ParseLoadTrajectoryResponse)
            .Add(MotorOpcodes.LOAD_TRAJECTORY_WITH_ANOTHER_RUNNING, AddressOf ParseLoadTrajectoryResponse)
            .Add(MotorOpcodes.START_MOTION, AddressOf ParseStartMotionResponse)
            .Add(MotorOpcodes.SOFT_STOP, AddressOf ParseSoftStopResponse)
            .Add(MotorOpcodes.REQUEST_CAT1_STOP, AddressOf ParseCAT1StopResponse)
            .Add(MotorOpcodes.KILL, AddressOf ParseKillResponse)
            .Add(MotorOpcodes.ENABLE_AXIS, AddressOf ParseEnableAxisResponse)
            .Add(MotorOpcodes.DISABLE_AXIS, AddressOf ParseDisableAxisResponse)
            .Add(MotorOpcodes.MANUAL_MODE, AddressOf ParseManualModeResponse)
            .Add(MotorOpcodes.AUTO_MODE, AddressOf ParseAutoModeResponse)
            .Add(MotorOpcodes.SET_MANUAL_SPEED, AddressOf ParseManualSpeedResponse)
            .Add(MotorOpcodes.VELOCITY_JOG, AddressOf ParseVelocityJogResponse)
            .Add(MotorOpcodes.VELOCITY_JOG_NO_ACCEL, AddressOf ParseVelocityJogNoAccelResponse)
            .Add(MotorOpcodes.GROUP_JOG, AddressOf ParseGroupJogResponse)
            .Add(MotorOpcodes.GROUP_JOG_NO_ACCEL, AddressOf ParseGroupJogNoAccelResponse)
            .Add(MotorOpcodes.UPDATE_RUNNING_SPEED, AddressOf ParseUpdateRunningSpeedResponse)
            .Add(MotorOpcodes.DEFINE_HOME, AddressOf ParseDefineHomeResponse)
            .Add(MotorOpcodes.UPDATE_FILTER, AddressOf ParseUpdateFilterResponse)
            .Add(MotorOpcodes.LOAD_FILTER, AddressOf ParseIgnoredResponse)
            .Add(MotorOpcodes.LOAD_POSITION_ERROR, AddressOf ParseLoadPositionErrorResponse)
            .Add(MotorOpcodes.LOAD_POSITION_ERROR_INTERRUPT, AddressOf ParseLoadPositionErrorResponse)
            .Add(MotorOpcodes.RESET_INTERRUPTS, AddressOf ParseIgnoredResponse)
            .Add(MotorOpcodes.CLEAR_POSITION_ERROR, AddressOf ParseIgnoredResponse)
            .Add(MotorOpcodes.ENABLE_GROUP_MOTION, AddressOf ParseIgnoredResponse)
            .Add(MotorOpcodes.MOTION_GROUP_STATUS, AddressOf ParseMotionGroupStatusResponse)
            .Add(MotorOpcodes.READ_LOAD_CELL_CONFIG, AddressOf ParseLoadCellConfigResponse)
            .Add(MotorOpcodes.GET_ENCODER_INFO, AddressOf ParseEncoderInfoResponse)
            .Add(MotorOpcodes.GET_SPEED_LIMITED_ZONE_PARAMS, AddressOf ParseSpeedLimitedZoneParamsResponse)
            .Add(MotorOpcodes.SET_SPEED_LIMITED_ZONE_PARAMS, AddressOf ParseSetSpeedLimitedZoneParamsResponse)
            .Add(MotorOpcodes.SET_TIME, AddressOf ParseIgnoredResponse)
            .Add(MotorOpcodes.SET_NAME, AddressOf ParseIgnoredResponse)
            .Add(MotorOpcodes.CLEAR_ENCODER_OFFSET, AddressOf ParseIgnoredResponse)
            .Add(MotorOpcodes.RE_INIT_MOTION_CONTROLLER, AddressOf ParseIgnoredResponse)
            .Add(MotorOpcodes.FLUX_DRIVE, AddressOf ParseIgnoredResponse)
            .Add(MotorOpcodes.AUX_OUTPUT_2_STROBE, AddressOf ParseIgnoredResponse)
            .Add(MotorOpcodes.MODBUS_READ_REGISTER, AddressOf ParseIgnoredResponse)
            .Add(MotorOpcodes.MODBUS_WRITE_REGISTER, AddressOf ParseIgnoredResponse)
        End With
    End Sub

    ''' <summary>
    ''' Every state instance is built here once; a MotorStateEnum value looked up elsewhere must
    ''' be registered, or the lookup throws KeyNotFoundException.
    ''' </summary>
    Private Sub InitMotorStates()
        With _states
            .Add(MotorState.MotorStateEnum.Disconnected, New Disconnected(Me))
            .Add(MotorState.MotorStateEnum.Idle, New Idle(Me))
            .Add(MotorState.MotorStateEnum.Complete, New Complete(Me))
            .Add(MotorState.MotorStateEnum.PercentJogStopped, New PercentJogStopped(Me))
            .Add(MotorState.MotorStateEnum.PercentJogForward, New PercentJogForward(Me))
            .Add(MotorState.MotorStateEnum.PercentJogReverse, New PercentJogReverse(Me))
            .Add(MotorState.MotorStateEnum.ForwardLimit, New FwdLimit(Me))
            .Add(MotorState.MotorStateEnum.ReverseLimit, New RevLimit(Me))
            .Add(MotorState.MotorStateEnum.MovementLoaded, New MovementLoaded(Me))
            .Add(MotorState.MotorStateEnum.RunningFwdStrictTiming, New RunningFwdStrictTiming(Me))
            .Add(MotorState.MotorStateEnum.RunningFwdStrictTimingWithAnotherLoaded, New RunningFwdStrictTimingWithAnotherMovementLoaded(Me))
            .Add(MotorState.MotorStateEnum.RunningRevStrictTiming, New RunningRevStrictTiming(Me))
            .Add(MotorState.MotorStateEnum.RunningRevStrictTimingWithAnotherLoaded, New RunningRevStrictTimingWithAnotherMovementLoaded(Me))
            .Add(MotorState.MotorStateEnum.RunningFwdTargetTolerance, New RunningFwdTargetWindow(Me))
            .Add(MotorState.MotorStateEnum.RunningFwdTargetToleranceWithAnotherLoaded, New RunningFwdTargetWithAnotherMovementLoaded(Me))
            .Add(MotorState.MotorStateEnum.RunningRevTargetTolerance, New RunningRevTargetWindow(Me))
            .Add(MotorState.MotorStateEnum.RunningRevTargetToleranceWithAnotherLoaded, New RunningRevTargetWithAnotherMovementLoaded(Me))
            .Add(MotorState.MotorStateEnum.PositionError, New PositionError(Me))
            .Add(MotorState.MotorStateEnum.GroupError, New GroupError(Me))
            .Add(MotorState.MotorStateEnum.SoftStopping, New SoftStopping(Me))
            .Add(MotorState.MotorStateEnum.EStop, New EStop(Me))
            .Add(MotorState.MotorStateEnum.Inactive, New Inactive(Me))
            .Add(MotorState.MotorStateEnum.UltimateLimit, New UltimateLimit(Me))
            .Add(MotorState.MotorStateEnum.DriveFault, New DriveFault(Me))
            .Add(MotorState.MotorStateEnum.BrakeFault, New BrakeFault(Me))
            .Add(MotorState.MotorStateEnum.MoveToPositionFwd, New MoveToPositionFwd(Me))
            .Add(MotorState.MotorStateEnum.MoveToPositionRev, New MoveToPositionRev(Me))
            .Add(MotorState.MotorStateEnum.XGroove, New XGroove(Me))
            .Add(MotorState.MotorStateEnum.Overweight, New Overweight(Me))
            .Add(MotorState.MotorStateEnum.Underweight, New Underweight(Me))
            .Add(MotorState.MotorStateEnum.LoadCellMismatch, New LoadCellMismatchAbort(Me))
            .Add(MotorState.MotorStateEnum.FwdInterlock, New FwdInterlock(Me))
            .Add(MotorState.MotorStateEnum.RevInterlock, New RevInterlock(Me))
            .Add(MotorState.MotorStateEnum.AllStopInterlock, New AllStopInterlock(Me))
            .Add(MotorState.MotorStateEnum.ExternalFault, New ExternalFault(Me))
            .Add(MotorState.MotorStateEnum.VelocityJogStopped, New VelocityJogStopped(Me))
            .Add(MotorState.MotorStateEnum.VelocityJogForward, New VelocityJogForward(Me))
            .Add(MotorState.MotorStateEnum.VelocityJogReverse, New VelocityJogReverse(Me))
            .Add(MotorState.MotorStateEnum.GroupJogStopped, New GroupJogStopped(Me))
            .Add(MotorState.MotorStateEnum.GroupJogForward, New GroupJogForward(Me))
            .Add(MotorState.MotorStateEnum.GroupJogReverse, New GroupJogReverse(Me))
            .Add(MotorState.MotorStateEnum.EncoderError, New EncoderErrorFault(Me))
            .Add(MotorState.MotorStateEnum.StagehandBusyFault, New StagehandBusyFault(Me))
            .Add(MotorState.MotorStateEnum.SpeedLimitedZoneAbort, New SpeedLimitedZoneAbort(Me))
            .Add(MotorState.MotorStateEnum.SpeedLimitedZoneMismatch, New SpeedLimitedZoneMismatch(Me))
        End With
    End Sub

    ''' <summary>
    ''' Replies are comma separated with the opcode in field 0. A reply that arrives while this
    ''' thread is still handling another one (a request sent from a handler and answered at once,
    ''' as the simulation does) waits until that handler is done, as a reply over the network
    ''' would: the states expect their own state change before the answer to what they sent.
    ''' </summary>
    Protected Overloads Overrides Sub ParseNetworkResponse(ByVal sourceConnection As IConnection, ByVal response As String)
        If String.IsNullOrEmpty(response) Then Return
        Dim responseList() As String = response.Split(","c)
        If _handlingResponse.Value Then
            _deferredResponses.Value.Enqueue(responseList)
            Return
        End If
        _handlingResponse.Value = True
        Try
            HandleResponse(responseList)
            While _deferredResponses.Value.Count > 0
                HandleResponse(_deferredResponses.Value.Dequeue())
            End While
        Catch ex As Exception
            ' Replies are mostly handled on the poller's thread, where an exception would end the
            ' program; the failure is logged instead.
            ActivityLog.LogError(Me, $"Failed to handle response {response}: {ex}")
        Finally
            _deferredResponses.Value.Clear()
            _handlingResponse.Value = False
        End Try
    End Sub

    ''' <summary>
    ''' A reply with an opcode that has no handler is logged and dropped.
    ''' </summary>
    Private Sub HandleResponse(ByVal responseList() As String)
        Dim handler As ResponseHandler = Nothing
        If _responseHandlers.TryGetValue(responseList(0), handler) Then
            handler.Invoke(responseList)
        Else
            ActivityLog.LogError(Me, $"Unexpected response {String.Join(",", responseList)}")
        End If
    End Sub

    ''' <summary>
    ''' Command acknowledgements carry the error code in field 1; 0 means the command was taken.
    ''' </summary>
    Private Function IsAccepted(ByVal responseList() As String) As Boolean
        If responseList.Length > 1 AndAlso responseList(1).Trim() = "0" Then Return True
        ActivityLog.LogError(Me, $"Command error in response {String.Join(",", responseList)}")
        Return False
    End Function

    Private Shared Function ParseInteger(ByVal responseList() As String, ByVal index As Integer) As Integer
        Dim value As Integer = 0
        If index < responseList.Length Then
            Dim d As Double
            If Double.TryParse(responseList(index), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then
                value = CInt(Math.Max(Math.Min(d, Integer.MaxValue), Integer.MinValue))
            End If
        End If
        Return value
    End Function

    Private Shared Function ParseDouble(ByVal responseList() As String, ByVal index As Integer) As Double
        Dim value As Double = 0
        If index < responseList.Length Then
            Double.TryParse(responseList(index), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value)
        End If
        Return value
    End Function

    ''' <summary>
    ''' A switch is reported as 1 when activated and 0 when clear.
    ''' </summary>
    Private Shared Function ParseSwitch(ByVal responseList() As String, ByVal index As Integer) As SwitchState
        If index >= responseList.Length Then Return SwitchState.Unknown
        Select Case responseList(index).Trim()
            Case "0"
                Return SwitchState.Clear
            Case "1"
                Return SwitchState.Activated
            Case Else
                Return SwitchState.Unknown
        End Select
    End Function

    Private Sub ParseIgnoredResponse(ByVal responseList() As String)
    End Sub

    ''' <summary>
    ''' The short status (FastStatusFields). Position comes first so that a state reaching its
    ''' target has done so before the faults and the trajectory flag are looked at.
    ''' </summary>
    Private Sub ParseFastStatusResponse(ByVal responseList() As String)
        If responseList.Length <= FastStatusFields.GroupMotionMotorStatus Then
            ActivityLog.LogError(Me, "Short fast status response")
            Return
        End If
        UpdateVersions(ParseInteger(responseList, FastStatusFields.HardwareVersion), ParseInteger(responseList, FastStatusFields.FirmwareVersion))
        UpdateEStop(ParseInteger(responseList, FastStatusFields.EStop) <> 0)

        Position.SetActualPosition(ParseInteger(responseList, FastStatusFields.ActualPosition))
        Position.SetDesiredPosition(ParseInteger(responseList, FastStatusFields.DesiredPosition))
        Speed.Value = Speed.ConvertSpeedToUserUnits(ParseInteger(responseList, FastStatusFields.ActualVelocity))
        Speed.DesiredSpeed = Speed.ConvertSpeedToUserUnits(ParseInteger(responseList, FastStatusFields.DesiredVelocity))

        Faults.SetLimitSwitchStatus(CType(ParseInteger(responseList, FastStatusFields.Limits) And Faults.LimitSwitches.FwdAndRevLimits, Faults.LimitSwitches))
        Faults.UltimateLimitSwitch = ParseSwitch(responseList, FastStatusFields.UltLimit)
        Faults.FwdInterlock = ParseSwitch(responseList, FastStatusFields.FwdInterlock)
        Faults.RevInterlock = ParseSwitch(responseList, FastStatusFields.RevInterlock)
        Faults.AllStopInterlock = ParseSwitch(responseList, FastStatusFields.AllStopInterlock)
        Faults.DriveFault = ParseSwitch(responseList, FastStatusFields.DriveFault)
        Faults.BrakeFault = ParseSwitch(responseList, FastStatusFields.BrakeFault)
        Faults.XGrooveSwitch = ParseSwitch(responseList, FastStatusFields.XGroove)
        Faults.ExternalFault = ParseSwitch(responseList, FastStatusFields.ExternalFault)
        GroupStatus = ParseInteger(responseList, FastStatusFields.GroupMotionMotorStatus)

        If responseList.Length > FastStatusFields.LoadCell1AuxWeightSafe Then
            LoadCell.UpdateStatus(ParseInteger(responseList, FastStatusFields.LoadCell1Value),
                                  ParseInteger(responseList, FastStatusFields.LoadCell1Alarm),
                                  ParseInteger(responseList, FastStatusFields.LoadCell1AuxWeightSafe) <> 0)
        End If

        UpdateDetailStatus(ParseInteger(responseList, FastStatusFields.DetailStatus))

        If responseList.Length > FastStatusFields.ModbusReg1 Then
            ReportModbusResponse(ParseInteger(responseList, FastStatusFields.ModbusRequestedReg), ParseInteger(responseList, FastStatusFields.ModbusReg1))
        End If
    End Sub

    ''' <summary>
    ''' The long status of version 6 and later (ExtendedFastStatusFields). The motion controller's
    ''' flags come as activity, event and operating mode registers; the detail status is made from
    ''' them: complete when not in motion, position error from the motion error event, motor off
    ''' while the axis is disabled.
    ''' </summary>
    Private Sub ParseExtendedFastStatusResponse(ByVal responseList() As String)
        If responseList.Length <= ExtendedFastStatusFields.GroupMotionMotorStatus Then
            ActivityLog.LogError(Me, "Short extended fast status response")
            Return
        End If
        UpdateVersions(ParseInteger(responseList, ExtendedFastStatusFields.HardwareVersion), ParseInteger(responseList, ExtendedFastStatusFields.FirmwareVersion))
        UpdateEStop(ParseInteger(responseList, ExtendedFastStatusFields.EStop) <> 0)

        _activityStatus.Value = ParseInteger(responseList, ExtendedFastStatusFields.ActivityStatus)
        _eventStatus.Value = ParseInteger(responseList, ExtendedFastStatusFields.EventStatus)
        _operatingModeStatus.Value = ParseInteger(responseList, ExtendedFastStatusFields.OperatingMode)

        Position.SetActualPosition(ParseInteger(responseList, ExtendedFastStatusFields.ActualPosition))
        Position.SetDesiredPosition(ParseInteger(responseList, ExtendedFastStatusFields.DesiredPosition))
        Position.UpdatePositionError(ParseInteger(responseList, ExtendedFastStatusFields.PositionError))
        Speed.Value = Speed.ConvertSpeedToUserUnits(ParseInteger(responseList, ExtendedFastStatusFields.ActualVelocity))
        Speed.DesiredSpeed = Speed.ConvertSpeedToUserUnits(ParseInteger(responseList, ExtendedFastStatusFields.DesiredVelocity))
        Speed.DesiredAcceleration = Speed.ConvertAccelToUserUnits(ParseInteger(responseList, ExtendedFastStatusFields.DesiredAcceleration))
        Speed.MotorCommand = ParseInteger(responseList, ExtendedFastStatusFields.MotorCommand) / 32767.0

        Faults.SetLimitSwitchStatusFromSeparateLimits(ParseSwitch(responseList, ExtendedFastStatusFields.FwdLimit), ParseSwitch(responseList, ExtendedFastStatusFields.RevLimit))
        Faults.SetUltimateLimitFromUltimateLimits(ParseSwitch(responseList, ExtendedFastStatusFields.FwdUltLimit), ParseSwitch(responseList, ExtendedFastStatusFields.RevUltLimit))
        Faults.FwdInterlock = ParseSwitch(responseList, ExtendedFastStatusFields.FwdInterlock)
        Faults.RevInterlock = ParseSwitch(responseList, ExtendedFastStatusFields.RevInterlock)
        Faults.AllStopInterlock = ParseSwitch(responseList, ExtendedFastStatusFields.AllStopInterlock)
        Faults.DriveFault = ParseSwitch(responseList, ExtendedFastStatusFields.DriveFault)
        Faults.BrakeFault = ParseSwitch(responseList, ExtendedFastStatusFields.BrakeFault)
        Faults.ExternalFault = ParseSwitch(responseList, ExtendedFastStatusFields.ExternalFault)
        Faults.XGrooveSwitch = ParseSwitch(responseList, ExtendedFastStatusFields.XGroove)
        GroupStatus = ParseInteger(responseList, ExtendedFastStatusFields.GroupMotionMotorStatus)

        If responseList.Length > ExtendedFastStatusFields.SensorOverrideBtn Then
            Faults.UltLimOverriden = ParseSwitch(responseList, ExtendedFastStatusFields.UltLimitOverrideBtn)
            Faults.FwdLimOverriden = ParseSwitch(responseList, ExtendedFastStatusFields.FwdLimitOverrideBtn)
            Faults.RevLimOverriden = ParseSwitch(responseList, ExtendedFastStatusFields.RevLimitOverrideBtn)
            Faults.SensorLimOverriden = ParseSwitch(responseList, ExtendedFastStatusFields.SensorOverrideBtn)
        End If
        If responseList.Length > ExtendedFastStatusFields.LoadCell1AuxWeightSafe Then
            LoadCell.UpdateStatus(ParseInteger(responseList, ExtendedFastStatusFields.LoadCell1Value),
                                  ParseInteger(responseList, ExtendedFastStatusFields.LoadCell1Alarm),
                                  ParseInteger(responseList, ExtendedFastStatusFields.LoadCell1AuxWeightSafe) <> 0)
        End If
        If responseList.Length > ExtendedFastStatusFields.IsZeroSpeeding Then
            Dim zeroSpeeding As Boolean = ParseInteger(responseList, ExtendedFastStatusFields.IsZeroSpeeding) <> 0
            If zeroSpeeding <> _isZeroSpeedBrakeRelease Then
                _isZeroSpeedBrakeRelease = zeroSpeeding
                NotifyPropertyChanged("IsZeroSpeedBrakeRelease")
            End If
        End If
        If responseList.Length > ExtendedFastStatusFields.KdLoopValue Then
            PidTuning.IntegratorSum = ParseInteger(responseList, ExtendedFastStatusFields.KiSumLoopValue)
            PidTuning.IntegratorContribution = ParseInteger(responseList, ExtendedFastStatusFields.KiContributionLoopValue)
            PidTuning.Derivative = ParseInteger(responseList, ExtendedFastStatusFields.KdLoopValue)
        End If
        If responseList.Length > ExtendedFastStatusFields.StagehandMenuOpen Then
            Faults.SlzAbort = ParseSwitch(responseList, ExtendedFastStatusFields.SpeedLimitedZoneAbort)
            Faults.StagehandBusyFault = ParseSwitch(responseList, ExtendedFastStatusFields.StagehandMenuOpen)
        End If

        Dim detail As Integer = 0
        If Not _activityStatus.InMotion Then detail = detail Or 4
        If _eventStatus.MotionError Then detail = detail Or 32
        If Not _operatingModeStatus.AxisEnabled Then detail = detail Or 128
        UpdateDetailStatus(detail)

        If responseList.Length > ExtendedFastStatusFields.ModbusReg1 Then
            ReportModbusResponse(ParseInteger(responseList, ExtendedFastStatusFields.ModbusRequestedReg), ParseInteger(responseList, ExtendedFastStatusFields.ModbusReg1))
        End If
    End Sub

    ''' <summary>
    ''' Every status carries the drive's answer to the last Modbus request, or the ready code
    ''' while there is none; the drive's state decides what it means.
    ''' </summary>
    Private Sub ReportModbusResponse(ByVal requestedRegister As Integer, ByVal register1Response As Integer)
        If Drive IsNot Nothing AndAlso Drive.State IsNot Nothing Then
            Drive.State.HandleModbusResponseReturned(New FastStatusModbusResponse(requestedRegister, register1Response, Position.Value))
        End If
    End Sub

    ''' <summary>
    ''' A real stagehand reports its hardware version in every status; a simulated one stands for
    ''' SimulatingHardwareVersion, so its report does not change the hardware info.
    ''' </summary>
    Private Sub UpdateVersions(ByVal major As Integer, ByVal firmware As Integer)
        If Not IsSimulating AndAlso major > 0 Then
            SetHardwareVersion(major)
        End If
        HardwareInfo.FirmwareVersion = firmware
    End Sub

    ''' <summary>
    ''' The states own the emergency stop flag; they hear only of a change.
    ''' </summary>
    Private Sub UpdateEStop(ByVal stopped As Boolean)
        If stopped <> Faults.EStop Then
            State.EStopChanged(stopped)
        End If
    End Sub

    ''' <summary>
    ''' A trajectory that was marked incomplete and is now reported complete has ended: the state
    ''' hears MovementTimeExpired. A newly reported position error goes to ExcessivePositionError.
    ''' </summary>
    Private Sub UpdateDetailStatus(ByVal newValue As Integer)
        Dim wasComplete As Boolean = _detailStatus.TrajectoryComplete
        Dim hadPositionError As Boolean = _detailStatus.ExcessivePositionError
        _detailStatus.Value = newValue
        If _detailStatus.ExcessivePositionError AndAlso Not hadPositionError Then
            State.ExcessivePositionError()
        End If
        If _detailStatus.TrajectoryComplete AndAlso Not wasComplete Then
            State.MovementTimeExpired()
        End If
    End Sub

    Private Sub ParseActualPositionResponse(ByVal responseList() As String)
        Position.SetActualPosition(ParseInteger(responseList, 1))
    End Sub

    Private Sub ParseActualVelocityResponse(ByVal responseList() As String)
        Speed.Value = Speed.ConvertSpeedToUserUnits(ParseInteger(responseList, 1))
    End Sub

    Private Sub ParseLimitStatusResponse(ByVal responseList() As String)
        Faults.SetLimitSwitchStatus(CType(ParseInteger(responseList, 1) And Faults.LimitSwitches.FwdAndRevLimits, Faults.LimitSwitches))
    End Sub

    Private Sub ParseLoadTrajectoryResponse(ByVal responseList() As String)
        If IsAccepted(responseList) Then
            State.EndLoadMovement()
        End If
    End Sub

    Private Sub ParseStartMotionResponse(ByVal responseList() As String)
        If IsAccepted(responseList) Then
            State.EndRunMovement()
        End If
    End Sub

    Private Sub ParseSoftStopResponse(ByVal responseList() As String)
        If IsAccepted(responseList) Then
            State.EndSoftStop()
        End If
    End Sub

    Private Sub ParseCAT1StopResponse(ByVal responseList() As String)
        If IsAccepted(responseList) Then
            State.EndCAT1Stop()
        End If
    End Sub

    Private Sub ParseKillResponse(ByVal responseList() As String)
        If IsAccepted(responseList) Then
            State.EndKill()
        End If
    End Sub

    Private Sub ParseEnableAxisResponse(ByVal responseList() As String)
        If IsAccepted(responseList) Then
            State.EndEnable()
        End If
    End Sub

    Private Sub ParseDisableAxisResponse(ByVal responseList() As String)
        If IsAccepted(responseList) Then
            State.EndDisable()
        End If
    End Sub

    Private Sub ParseManualModeResponse(ByVal responseList() As String)
        If IsAccepted(responseList) Then
            State.EndManualMode()
        End If
    End Sub

    Private Sub ParseAutoModeResponse(ByVal responseList() As String)
        If IsAccepted(responseList) Then
            State.EndAutoMode()
        End If
    End Sub

    Private Sub ParseManualSpeedResponse(ByVal responseList() As String)
        If IsAccepted(responseList) Then
            State.EndManualSpeed()
        End If
    End Sub

    Private Sub ParseVelocityJogResponse(ByVal responseList() As String)
        If IsAccepted(responseList) Then
            State.EndVelocityJog()
        End If
    End Sub

    Private Sub ParseVelocityJogNoAccelResponse(ByVal responseList() As String)
        If IsAccepted(responseList) Then
            State.EndChangeVelocityJogSpeed()
        End If
    End Sub

    Private Sub ParseGroupJogResponse(ByVal responseList() As String)
        If IsAccepted(responseList) Then
            State.EndGroupJog()
        End If
    End Sub

    Private Sub ParseGroupJogNoAccelResponse(ByVal responseList() As String)
        If IsAccepted(responseList) Then
            State.EndChangeGroupJogSpeed()
        End If
    End Sub

    Private Sub ParseUpdateRunningSpeedResponse(ByVal responseList() As String)
        If IsAccepted(responseList) Then
            State.EndUpdateSpeed()
        End If
    End Sub

    ''' <summary>
    ''' A new home moves every position; the state hears of it and the position is read again.
    ''' </summary>
    Private Sub ParseDefineHomeResponse(ByVal responseList() As String)
        If IsAccepted(responseList) Then
            State.PositionReset()
            RequestStatusUpdate()
        End If
    End Sub

    Private Sub ParseUpdateFilterResponse(ByVal responseList() As String)
        If IsAccepted(responseList) Then
            PidTuning.FilterLoaded = True
        End If
    End Sub

    Private Sub ParseLoadPositionErrorResponse(ByVal responseList() As String)
        If IsAccepted(responseList) Then
            Position.ErrorLoaded = True
        End If
    End Sub

    Private Sub ParseMotionGroupStatusResponse(ByVal responseList() As String)
        GroupStatus = ParseInteger(responseList, 1)
    End Sub

    ''' <summary>
    ''' Fields after the opcode: scaling, offset, underweight, overweight and auxiliary-weight
    ''' threshold. A reply without them carries no configuration.
    ''' </summary>
    Private Sub ParseLoadCellConfigResponse(ByVal responseList() As String)
        If responseList.Length < 6 Then Return
        LoadCell.UpdateStagehandConfig(ParseDouble(responseList, 1), ParseDouble(responseList, 2), ParseDouble(responseList, 3),
                                       ParseDouble(responseList, 4), ParseDouble(responseList, 5))
    End Sub

    ''' <summary>
    ''' Fields after the opcode: absolute encoder (1 or 0), the encoder offset in counts and an
    ''' encoder error flag.
    ''' </summary>
    Private Sub ParseEncoderInfoResponse(ByVal responseList() As String)
        If responseList.Length < 4 Then Return
        Position.UpdateEncoderInfo(ParseInteger(responseList, 1) <> 0, ParseInteger(responseList, 2), ParseInteger(responseList, 3) <> 0)
    End Sub

    ''' <summary>
    ''' Fields after the opcode, as SET_SPEED_LIMITED_ZONE_PARAMS sends them: forward position,
    ''' forward speed, reverse position, reverse speed.
    ''' </summary>
    Private Sub ParseSpeedLimitedZoneParamsResponse(ByVal responseList() As String)
        If responseList.Length < 5 Then Return
        Speed.UpdateStagehandSLZParams(ParseInteger(responseList, 1), ParseInteger(responseList, 2), ParseInteger(responseList, 3), ParseInteger(responseList, 4))
    End Sub

    ''' <summary>
    ''' Once the stagehand has taken new zone settings they are read back, which ends a mismatch.
    ''' </summary>
    Private Sub ParseSetSpeedLimitedZoneParamsResponse(ByVal responseList() As String)
        If IsAccepted(responseList) Then
            Connection.IssueRequestNow(MotorOpcodes.GET_SPEED_LIMITED_ZONE_PARAMS & ",1")
        End If
    End Sub

    ''' <summary>
    ''' Receives the whole split reply, including the opcode at index 0.
    ''' </summary>
    Private Delegate Sub ResponseHandler(ByVal responseList() As String)

#End Region

End Class
