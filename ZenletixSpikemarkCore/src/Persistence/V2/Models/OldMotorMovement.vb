' Models one motor's move within a cue. It holds a target position, speed, acceleration and
' deceleration, and derives the running time and ramp times from them through
' TrajectoryCalculation. Values start from the motor's defaults and are clamped against the
' motor's limits on every set; setting a time instead back-solves speed and rates through
' SetDuration. The movement listens to the motor, to its Position and Speed objects, to its own
' target Spike and to the previous movement, and re-raises PropertyChanged for derived values so
' bound views refresh. ID and Description live on the parent cue, and travel is measured from the
' previous movement's target, or from the motor's live position when the movement is its own
' predecessor.
Imports Zenletix.SpikemarkCore.MotorStates
Imports Zenletix.SpikemarkCore.Spikes
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows.Data

Namespace Persistence.V2.Models
''' <summary>
''' Relies on OldMovement for NotifyPropertyChanged, IsDirty, Status and the PrevOldMovement link;
''' the overrides below send identity to the parent cue and timing to this motor.
''' </summary>
Public Class OldMotorMovement : Inherits OldMovement

    ''' <summary>
    ''' Builds a movement for a new cue step. It first lets the two-argument constructor do all the
    ''' wiring, then seeds speed and rates from the motor's Speed defaults. Pass inGroup True when
    ''' the caller places the movement itself; otherwise it is added to cue here, after every
    ''' handler is attached.
    ''' </summary>
    Public Sub New(motor As Motor, cue As OldMovement, Optional inGroup As Boolean = False)
        Me.New(cue, motor)
        ' Fields are written directly, so no clamping, IsDirty or Load runs during construction.
        _speed = _motor.Speed.DefaultValue
        _accel = _motor.Speed.DefaultAccel
        _decel = _motor.Speed.DefaultDecel
        If Not inGroup Then _cue.Add(Me)
    End Sub

    ''' <summary>
    ''' Wires the movement to motor and cue but sets no speed, acceleration or deceleration. They
    ''' stay 0, so TotalTime reports 0 until they are set, for example by CopyFrom. The target
    ''' starts as a new Spike at the motor's current position, so an unedited movement covers zero
    ''' distance.
    ''' </summary>
    Public Sub New(cue As OldMovement, motor As Motor)
        _motor = motor
        _cue = cue
        _position = New Spike(_motor.Position.Value)
        MovementStats = New ObservableCollection(Of List(Of DriveStats))
        ' Registers the lock with WPF so the bound MovementStats collection may be changed from
        ' non-UI threads; the registration covers the instance assigned on the line above.
        BindingOperations.EnableCollectionSynchronization(_movementStats, _movementStatsLock)
        ' The state tables index _motor.States, so _motor must already be set when this runs.
        InitMovementStates()
        MotorStateChanged()
        ' All three sources feed one handler, which tells them apart only by property name (Max,
        ' MaxForward, MinReverse, Units, State or HardwareInfo), whichever object raises it.
        AddHandler _motor.PropertyChanged, AddressOf MotorPropertyChanged
        AddHandler _motor.Position.PropertyChanged, AddressOf MotorPropertyChanged
        AddHandler _motor.Speed.PropertyChanged, AddressOf MotorPropertyChanged
        ' Hooked so that edits to the target spike mark the movement dirty and refresh the
        ' timings.
        AddHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
    End Sub

    ''' <summary>
    ''' Each entry is a list of DriveStats; replacing the whole collection raises MovementStats.
    ''' </summary>
    Public Property MovementStats As ObservableCollection(Of List(Of DriveStats))
        Get
            Return _movementStats
        End Get
        Set(value As ObservableCollection(Of List(Of DriveStats)))
            _movementStats = value
            NotifyPropertyChanged("MovementStats")
        End Set
    End Property

    ''' <summary>
    ''' Stagehand and Motor both return the same motor; toString reads its Name through Stagehand.
    ''' </summary>
    Public Overrides ReadOnly Property Stagehand As Stagehand
        Get
            Return _motor
        End Get
    End Property
    Public ReadOnly Property Motor As Motor
        Get
            Return _motor
        End Get
    End Property
    Private _motor As Motor

    ''' <summary>
    ''' Two lookup tables from the motor's state objects to a movement status, filled by
    ''' InitMovementStates. They differ only for Complete and the Running states.
    ''' </summary>
    Dim _currentStates As Dictionary(Of MotorState, MovementStateEnum)
    Dim _loadedStates As Dictionary(Of MotorState, MovementStateEnum)

    Dim _countdownTimer As CountdownTimer
    ''' <summary>
    ''' Parent cue: it supplies ID and Description, and the first constructor adds this movement to
    ''' it.
    ''' </summary>
    Private _cue As OldMovement

    Private _movementStatsLock As New Object()
    Private _movementStats As ObservableCollection(Of List(Of DriveStats))

#Region " OldMotorMovement Properties "

    Public Overrides ReadOnly Property Parent() As OldMovement
        Get
            Return _cue
        End Get
    End Property

    ''' <summary>
    ''' ID always comes from the parent cue. ParentIDChanged re-raises it when the cue's ID changes,
    ''' and setting it here throws.
    ''' </summary>
    Public Overrides Property ID() As Double
        Get
            Return _cue.ID
        End Get
        Set(value As Double)
            Throw New InvalidOperationException("Can't set ID on MotorMovement. Set ID on parent cue instead.")
        End Set
    End Property

    ''' <summary>
    ''' A motor movement has no owner list: the getter always returns Nothing and any assignment
    ''' throws.
    ''' </summary>
    Public Overrides Property Owner As IMovementList
        Get
            Return Nothing
        End Get
        Set(value As IMovementList)
            Throw New InvalidOperationException("Cannot change owner of movement after creation.")
        End Set
    End Property


    ''' <summary>
    ''' Assigning a new predecessor moves the position-change subscription from the old one to the
    ''' new one, then raises Previous, TotalTime and RampTime. Assigning the current predecessor
    ''' does nothing.
    ''' </summary>
    Public Overrides Property Previous() As OldMovement
        Get
            Return MyBase.Previous
        End Get
        Set(value As OldMovement)
            If Not Object.ReferenceEquals(value, PrevOldMovement) Then
                ' A movement that is its own predecessor is never subscribed to itself;
                ' GetPreviousPosition and GetTravelDistance then start from the motor's live
                ' position.
                If (PrevOldMovement IsNot Nothing) AndAlso (Not Object.ReferenceEquals(PrevOldMovement, Me)) Then
                    RemoveHandler PrevOldMovement.PropertyChanged, AddressOf PreviousMovementPositionChanged
                End If
                PrevOldMovement = value
                If (PrevOldMovement IsNot Nothing) AndAlso (Not Object.ReferenceEquals(PrevOldMovement, Me)) Then
                    AddHandler PrevOldMovement.PropertyChanged, AddressOf PreviousMovementPositionChanged
                End If
                NotifyPropertyChanged("Previous")
                NotifyPropertyChanged("TotalTime")
                NotifyPropertyChanged("RampTime")
            End If
        End Set
    End Property

    Public Overrides Property TotalTime() As Double
        Get
            ' If speed, acceleration or deceleration is within 0.001 of zero, the time is 0 and
            ' the trajectory calculation is not called. Otherwise the time covers the travel from
            ' the previous movement's position to this target.
            If Doubles.AreEqual(Speed, 0, 0.001) Or Doubles.AreEqual(Acceleration, 0, 0.001) Or Doubles.AreEqual(Deceleration, 0, 0.001) Then
                Return 0
            Else
                Return CalculateTotalRunningTime(GetPreviousPosition())
            End If
        End Get
        Set(value As Double)
            ' Keeps the current accel and decel ramp times and back-solves speed and rates for the
            ' new duration. If SetDuration rejects the result, only the notifications fire. Load
            ' runs again when the movement is loaded.
            SetDuration(RampTime, DecelRampTime, value)
            NotifyPropertyChanged("TotalTime")
            NotifyPropertyChanged("RampTime")
            If Status = MovementStateEnum.loaded Then Load()
        End Set
    End Property

    Public Overrides Property RampTime() As Double
        Get
            ' Recomputed on every read from Speed and Acceleration; no ramp time is stored.
            Return TrajectoryCalculation.CalculateRampTime(Speed, Acceleration, 0)
        End Get
        Set(value As Double)
            ' Clamps the requested ramp so that it and the decel ramp fit in the current total.
            ' With total 10 and decel ramp 4, a request of 7 becomes 6.
            value = BoundToValidRampTime(value, DecelRampTime, TotalTime)
            SetDuration(value, DecelRampTime, TotalTime)
            NotifyPropertyChanged("TotalTime")
            NotifyPropertyChanged("RampTime")
            NotifyPropertyChanged("DecelRampTime")
            If Status = MovementStateEnum.loaded Then Load()
            ' Hardware without asymmetric support gets an equal decel ramp. Assigning
            ' DecelRampTime re-enters that setter, which clamps against the new RampTime and calls
            ' SetDuration a second time.
            If Not _motor.HardwareInfo.SupportsAsymmetricAcceleration Then
                DecelRampTime = value
            End If
        End Set
    End Property

    Public Overrides Property DecelRampTime() As Double
        Get
            ' A _decel of 0 means no separate deceleration is stored, so the decel ramp mirrors
            ' the accel ramp; the same holds on hardware without asymmetric acceleration.
            If Doubles.AreEqual(0, _decel, 0.001) Then
                Return RampTime
            ElseIf Motor.HardwareInfo.SupportsAsymmetricAcceleration Then
                Return TrajectoryCalculation.CalculateRampTime(0, Deceleration, Speed)
            Else
                Return RampTime
            End If
        End Get
        Set(value As Double)
            ' Clamped so that the accel ramp plus this ramp fit within the current total before
            ' the new profile is solved.
            value = BoundToValidRampTime(value, RampTime, TotalTime)
            SetDuration(RampTime, value, TotalTime)
            NotifyPropertyChanged("TotalTime")
            NotifyPropertyChanged("RampTime")
            NotifyPropertyChanged("DecelRampTime")
            If Status = MovementStateEnum.loaded Then Load()
        End Set
    End Property

    Private _accel As Double
    Public Overrides Property Acceleration() As Double
        Get
            Return _accel
        End Get
        Set(value As Double)
            ' Bounding takes the magnitude and caps it at the motor's Speed.Max.
            Dim newAccel = BoundToValidAccel(value)
            ' Runs when the bounded value differs from the stored one, or when bounding changed
            ' the input, so a clamped or negated entry still notifies and marks dirty. Example:
            ' with _accel 2, setting -2 gives newAccel 2, which equals _accel but not the input,
            ' so the block runs.
            If Doubles.AreNotEqual(newAccel, _accel, 0.001) Or Doubles.AreNotEqual(newAccel, value, 0.001) Then
                _accel = newAccel
                NotifyPropertyChanged("Accel")
                NotifyPropertyChanged("TotalTime")
                NotifyPropertyChanged("RampTime")
                IsDirty = True
                If Status = MovementStateEnum.loaded Then Load()
                ' Without asymmetric hardware, deceleration follows acceleration. The getter would
                ' return Acceleration anyway, but storing it keeps _decel matching if HardwareInfo
                ' later reports asymmetric support.
                If Not _motor.HardwareInfo.SupportsAsymmetricAcceleration Then
                    Deceleration = _accel
                End If
            End If
        End Set
    End Property

    Private _decel As Double
    Public Overrides Property Deceleration() As Double
        Get
            ' The stored _decel is returned only when it is non-zero and the hardware supports
            ' asymmetric acceleration; otherwise deceleration equals Acceleration. The setter
            ' compares against _decel, not against this getter.
            If Doubles.AreEqual(0, _decel, 0.001) Then
                Return Acceleration
            ElseIf Me.Motor.HardwareInfo.SupportsAsymmetricAcceleration Then
                Return _decel
            Else
                Return Acceleration
            End If
        End Get
        Set(value As Double)
            Dim newDecel = BoundToValidAccel(value)
            ' Same guard as Acceleration. A clamped or negated input still notifies, but nothing
            ' is copied back into Acceleration.
            If Doubles.AreNotEqual(newDecel, _decel, 0.001) Or Doubles.AreNotEqual(newDecel, value, 0.001) Then
                _decel = newDecel
                NotifyPropertyChanged("Decel")
                NotifyPropertyChanged("TotalTime")
                NotifyPropertyChanged("DecelRampTime")
                IsDirty = True
                If Status = MovementStateEnum.loaded Then
                    Load()
                End If
            End If
        End Set
    End Property

    Private _position As Spike
    Public Overrides Property Position As Spike
        Get
            ' Clamped to the motor's travel range on read. An out-of-range target yields a new
            ' Spike at the limit, which is not the stored instance and has no handler attached, so
            ' edits to it do not reach this movement. Example: MaxForward 100 and a stored 120
            ' read as a new spike at 100.
            Return GetValidPosition(_position)
        End Get
        Set(value As Spike)
            ' Nothing and the same instance are ignored. Otherwise the handler moves from the old
            ' spike to the new one, so only the current target raises SpikePropertyChanged.
            If Not Object.ReferenceEquals(value, _position) AndAlso value IsNot Nothing Then
                RemoveHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
                _position = value
                AddHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
                NotifyPropertyChanged("Position")
                NotifyPropertyChanged("TotalTime")
                NotifyPropertyChanged("RampTime")
                IsDirty = True
                If Status = MovementStateEnum.loaded Then Load()
            End If
        End Set
    End Property

    Public ReadOnly Property PosUnits As PositionUnits
        Get
            Return _motor.Position.Units
        End Get
    End Property

    Public Overrides Property Description() As String
        Get

            ' Description belongs to the parent cue: setting it writes through to the cue, and
            ' raises here only when the text differs.
            Return _cue.Description
        End Get
        Set(value As String)
            If Not _cue.Description = value Then
                _cue.Description = value
                NotifyPropertyChanged("Description")
            End If
        End Set
    End Property

    Private _speed As Double
    Public Overrides Property Speed() As Double
        Get
            Return _speed
        End Get
        Set(value As Double)
            ' Speed is stored as a magnitude capped at the motor's Speed.Max; with Max 3, an input
            ' of -5 stores 3.
            Dim newSpeed = BoundToValidSpeed(value)
            If Doubles.AreNotEqual(newSpeed, _speed, 0.001) Or Doubles.AreNotEqual(newSpeed, value, 0.001) Then
                _speed = newSpeed
                NotifyPropertyChanged("Speed")
                NotifyPropertyChanged("TotalTime")
                NotifyPropertyChanged("RampTime")
                IsDirty = True
                If Status = MovementStateEnum.loaded Then Load()
            End If
        End Set
    End Property

    Public Overrides Property TimeRemaining() As Double
        Get
            ' With no countdown timer the remaining time reads 0; the protected setter discards
            ' its value.
            If _countdownTimer Is Nothing Then Return 0
            Return _countdownTimer.TimeRemaining
        End Get
        Protected Set(value As Double)
        End Set
    End Property

#End Region


#Region " Public Methods "

    Public Overrides Sub Load()
    End Sub

    Public Overrides Sub UnLoad()
    End Sub

    Public Overrides Sub ParentIDChanged()
        ' ID is read from the cue, so a cue ID change only needs to be re-raised here.
        NotifyPropertyChanged("ID")
    End Sub

    Public Overrides Sub UpdateTimeRemaining()
        ' Does nothing when no countdown timer exists.
        If _countdownTimer IsNot Nothing Then _countdownTimer.UpdateCountdown()
    End Sub

    Public Overrides Sub PreviousMovementChanged()

    End Sub

    Public Overrides Sub Run()
    End Sub

    Public Sub MotorStateChanged()

    End Sub

#End Region

#Region " Protected Methods "
    ''' <summary>
    ''' Builds both status tables, keyed by the motor's state objects from _motor.States. Indexer
    ''' assignment means a repeated key overwrites instead of throwing. Both tables send faults,
    ''' limits, interlocks and SoftStopping to faulted, jogs, Idle and position moves to unloaded,
    ''' MovementLoaded to loaded and Inactive to inactive.
    ''' </summary>
    Private Sub InitMovementStates()
        _currentStates = New Dictionary(Of MotorState, MovementStateEnum)
        ' In _currentStates, Complete maps to complete and every Running state maps to running.
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.Complete)) = Models.MovementStateEnum.complete
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.Disconnected)) = Models.MovementStateEnum.faulted
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.EStop)) = Models.MovementStateEnum.faulted
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.ForwardLimit)) = Models.MovementStateEnum.faulted
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.Idle)) = Models.MovementStateEnum.unloaded
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.GroupJogForward)) = Models.MovementStateEnum.unloaded
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.GroupJogReverse)) = Models.MovementStateEnum.unloaded
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.GroupJogStopped)) = Models.MovementStateEnum.unloaded
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.VelocityJogForward)) = Models.MovementStateEnum.unloaded
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.VelocityJogReverse)) = Models.MovementStateEnum.unloaded
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.VelocityJogStopped)) = Models.MovementStateEnum.unloaded
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.PercentJogForward)) = Models.MovementStateEnum.unloaded
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.PercentJogReverse)) = Models.MovementStateEnum.unloaded
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.PercentJogStopped)) = Models.MovementStateEnum.unloaded
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.MoveToPositionFwd)) = Models.MovementStateEnum.unloaded
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.MoveToPositionRev)) = Models.MovementStateEnum.unloaded
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.MovementLoaded)) = Models.MovementStateEnum.loaded
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.PositionError)) = Models.MovementStateEnum.faulted
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.GroupError)) = Models.MovementStateEnum.faulted
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.ReverseLimit)) = Models.MovementStateEnum.faulted
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.UltimateLimit)) = Models.MovementStateEnum.faulted
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.DriveFault)) = Models.MovementStateEnum.faulted
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.BrakeFault)) = Models.MovementStateEnum.faulted
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.ExternalFault)) = Models.MovementStateEnum.faulted
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.Overweight)) = Models.MovementStateEnum.faulted
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.Underweight)) = Models.MovementStateEnum.faulted
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.LoadCellMismatch)) = Models.MovementStateEnum.faulted
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.XGroove)) = Models.MovementStateEnum.faulted
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.FwdInterlock)) = Models.MovementStateEnum.faulted
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.RevInterlock)) = Models.MovementStateEnum.faulted
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.AllStopInterlock)) = Models.MovementStateEnum.faulted
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.RunningFwdStrictTiming)) = Models.MovementStateEnum.running
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.RunningFwdStrictTimingWithAnotherLoaded)) = Models.MovementStateEnum.running
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.RunningFwdTargetTolerance)) = Models.MovementStateEnum.running
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.RunningFwdTargetToleranceWithAnotherLoaded)) = Models.MovementStateEnum.running
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.RunningRevStrictTiming)) = Models.MovementStateEnum.running
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.RunningRevStrictTimingWithAnotherLoaded)) = Models.MovementStateEnum.running
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.RunningRevTargetTolerance)) = Models.MovementStateEnum.running
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.RunningRevTargetToleranceWithAnotherLoaded)) = Models.MovementStateEnum.running
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.SoftStopping)) = Models.MovementStateEnum.faulted
        _currentStates.Item(_motor.States(MotorState.MotorStateEnum.Inactive)) = Models.MovementStateEnum.inactive

        _loadedStates = New Dictionary(Of MotorState, MovementStateEnum)
        ' In _loadedStates, Complete maps to unloaded, and a Running state is loaded only in its
        ' WithAnotherLoaded variant and unloaded otherwise.
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.Complete)) = Models.MovementStateEnum.unloaded
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.Disconnected)) = Models.MovementStateEnum.faulted
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.EStop)) = Models.MovementStateEnum.faulted
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.ForwardLimit)) = Models.MovementStateEnum.faulted
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.Idle)) = Models.MovementStateEnum.unloaded
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.GroupJogForward)) = Models.MovementStateEnum.unloaded
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.GroupJogReverse)) = Models.MovementStateEnum.unloaded
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.GroupJogStopped)) = Models.MovementStateEnum.unloaded
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.VelocityJogForward)) = Models.MovementStateEnum.unloaded
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.VelocityJogReverse)) = Models.MovementStateEnum.unloaded
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.VelocityJogStopped)) = Models.MovementStateEnum.unloaded
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.PercentJogForward)) = Models.MovementStateEnum.unloaded
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.PercentJogReverse)) = Models.MovementStateEnum.unloaded
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.PercentJogStopped)) = Models.MovementStateEnum.unloaded
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.MoveToPositionFwd)) = Models.MovementStateEnum.unloaded
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.MoveToPositionRev)) = Models.MovementStateEnum.unloaded
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.MovementLoaded)) = Models.MovementStateEnum.loaded
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.PositionError)) = Models.MovementStateEnum.faulted
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.GroupError)) = Models.MovementStateEnum.faulted
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.ReverseLimit)) = Models.MovementStateEnum.faulted
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.XGroove)) = Models.MovementStateEnum.faulted
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.Overweight)) = Models.MovementStateEnum.faulted
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.Underweight)) = Models.MovementStateEnum.faulted
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.LoadCellMismatch)) = Models.MovementStateEnum.faulted
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.FwdInterlock)) = Models.MovementStateEnum.faulted
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.RevInterlock)) = Models.MovementStateEnum.faulted
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.AllStopInterlock)) = Models.MovementStateEnum.faulted
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.RunningFwdStrictTiming)) = Models.MovementStateEnum.unloaded
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.RunningFwdStrictTimingWithAnotherLoaded)) = Models.MovementStateEnum.loaded
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.RunningFwdTargetTolerance)) = Models.MovementStateEnum.unloaded
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.RunningFwdTargetToleranceWithAnotherLoaded)) = Models.MovementStateEnum.loaded
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.RunningRevStrictTiming)) = Models.MovementStateEnum.unloaded
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.RunningRevStrictTimingWithAnotherLoaded)) = Models.MovementStateEnum.loaded
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.RunningRevTargetTolerance)) = Models.MovementStateEnum.unloaded
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.RunningRevTargetToleranceWithAnotherLoaded)) = Models.MovementStateEnum.loaded
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.SoftStopping)) = Models.MovementStateEnum.faulted
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.Inactive)) = Models.MovementStateEnum.inactive
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.UltimateLimit)) = Models.MovementStateEnum.faulted
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.DriveFault)) = Models.MovementStateEnum.faulted
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.BrakeFault)) = Models.MovementStateEnum.faulted
        _loadedStates.Item(_motor.States(MotorState.MotorStateEnum.ExternalFault)) = Models.MovementStateEnum.faulted

    End Sub

    ''' <summary>
    ''' Clamps a target into the motor's MinReverse to MaxForward range; an in-range target is
    ''' returned as the same instance. A Nothing argument throws NullReferenceException when Value
    ''' is read.
    ''' </summary>
    Public Function GetValidPosition(targetPosition As Spike) As Spike
        If targetPosition.Value > _motor.Position.MaxForward Then
            Return New Spike(_motor.Position.MaxForward)
        ElseIf targetPosition.Value < _motor.Position.MinReverse Then
            Return New Spike(_motor.Position.MinReverse)
        Else
            Return targetPosition
        End If
    End Function

    ''' <summary>
    ''' Takes the absolute value first, so speed never carries direction, then caps it at Speed.Max.
    ''' </summary>
    Public Function BoundToValidSpeed(targetSpeed As Double) As Double
        targetSpeed = Math.Abs(targetSpeed)
        Return Math.Min(targetSpeed, _motor.Speed.Max)
    End Function

    ''' <summary>
    ''' Acceleration and deceleration are capped by the same Speed.Max limit as speed, after taking
    ''' the magnitude.
    ''' </summary>
    Public Function BoundToValidAccel(targetAccel As Double) As Double
        targetAccel = Math.Abs(targetAccel)
        Return Math.Min(targetAccel, _motor.Speed.Max)
    End Function

    ''' <summary>
    ''' Keeps targetRamp when both ramps fit in fixedTotalTime, else returns the room left after
    ''' fixedRamp. With total 4, fixed 2 and target 3, 3+2 exceeds 4, so 2 is returned. If fixedRamp
    ''' alone exceeds the total, the result is negative.
    ''' </summary>
    Public Function BoundToValidRampTime(targetRamp As Double, fixedRamp As Double, fixedTotalTime As Double) As Double
        If targetRamp + fixedRamp <= fixedTotalTime Then
            Return targetRamp
        Else
            Return fixedTotalTime - fixedRamp
        End If
    End Function

    ''' <summary>
    ''' Start point for this movement's travel: the motor's live position when the movement is its
    ''' own predecessor, else the previous movement's target. A Previous of Nothing throws in the
    ''' second branch.
    ''' </summary>
    Public Function GetPreviousPosition() As Double

        If Object.ReferenceEquals(Previous, Me) Then
            Return _motor.Position.Value
        Else
            Return Previous.Position.Value
        End If
    End Function

    ''' <summary>
    ''' Measures from the motor's current position rather than the previous movement's target, and
    ''' skips TotalTime's zero checks.
    ''' </summary>
    Public Overrides Function GetTotalTimeFromCurrentPosition() As Double
        Return CalculateTotalRunningTime(_motor.Position.Value)
    End Function

    ''' <summary>
    ''' Any argument left as Nothing falls back to this movement's current value. Passing only spd=2
    ''' times a move at speed 2 with the stored acceleration, deceleration and clamped target.
    ''' </summary>
    Public Function CalculateTotalRunningTime(prevPosition As Double, Optional targetPosition As Double? = Nothing, Optional spd As Double? = Nothing, Optional acl As Double? = Nothing, Optional dcl As Double? = Nothing) As Double
        spd = If(spd Is Nothing, Speed, spd)
        acl = If(acl Is Nothing, Acceleration, acl)
        dcl = If(dcl Is Nothing, Deceleration, dcl)
        targetPosition = If(targetPosition Is Nothing, Position.Value, targetPosition)
        Return TrajectoryCalculation.CalculateTotalRunningTime(prevPosition, targetPosition.Value, spd.Value, acl.Value, dcl.Value)
    End Function

    ''' <summary>
    ''' Back-solves a profile: speed from the travel distance, total time and both ramp times, then
    ''' each rate from its ramp time and that speed. The three are applied only if none is zero, so
    ''' a zero distance or degenerate ramps leave the movement unchanged.
    ''' </summary>
    Public Overrides Sub SetDuration(aRampTime As Double, dRampTime As Double, toteTime As Double)
        Dim calculatedSpeed = TrajectoryCalculation.CalculateSpeedFromTimeValues(GetTravelDistance(Position.Value), toteTime, aRampTime, dRampTime)
        Dim calculatedAccel = TrajectoryCalculation.CalculateAcceleration(aRampTime, calculatedSpeed)
        Dim calculatedDecel = TrajectoryCalculation.CalculateAcceleration(dRampTime, calculatedSpeed)

        If Not Doubles.IsZero(calculatedSpeed) AndAlso Not Doubles.IsZero(calculatedAccel) AndAlso Not Doubles.IsZero(calculatedDecel) Then
            ' Assigned through the setters, so each is bounded, notified and marks dirty.
            ' Acceleration comes before Deceleration because, on hardware without asymmetric
            ' support, it copies itself into Deceleration, which the next line then overwrites.
            Speed = calculatedSpeed
            Acceleration = calculatedAccel
            Deceleration = calculatedDecel
        End If
    End Sub

    ''' <summary>
    ''' Same start-point rule as GetPreviousPosition. The absolute value keeps reverse moves
    ''' positive: from 50 to 20 gives 30.
    ''' </summary>
    Public Function GetTravelDistance(targetPosition As Double) As Double

        If Object.ReferenceEquals(Previous, Me) Then
            Return Math.Abs(targetPosition - _motor.Position.Value)
        Else
            Return Math.Abs(targetPosition - Previous.Position.Value)
        End If

    End Function
    Public Overrides Function toString() As String
        ' With ID 3 and a motor named M1, this yields Movement #3 Motor: M1.
        Return "Movement #" & ID & " Motor: " & Stagehand.Name
    End Function

    Public Sub CloneMove(oldMotor As Motor, newParent As Double)
    End Sub

    ''' <summary>
    ''' Copies target, speed and rates from another motor movement; DirectCast throws
    ''' InvalidCastException for any other OldMovement type. When the source target is in range, its
    ''' own Spike instance is stored, so both movements then react to edits of that spike.
    ''' </summary>
    Public Overrides Sub CopyFrom(anotherOldMovement As OldMovement)
        Dim m = DirectCast(anotherOldMovement, OldMotorMovement)
        Position = anotherOldMovement.Position
        Speed = m.Speed
        ' Deceleration is assigned last so that it overwrites the copy Acceleration makes on
        ' hardware without asymmetric support.
        Acceleration = m.Acceleration
        Deceleration = m.Deceleration
    End Sub

#End Region

#Region " Event Handlers "

    ''' <summary>
    ''' On Max, reassigning the stored values pushes them back through the setters, which re-clamp
    ''' against the new maximum. If nothing changes, the setter guards suppress notifications.
    ''' </summary>
    Private Sub MotorPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "Max"
                Speed = _speed
                Acceleration = _accel
                Deceleration = _decel
            ' A limit change alters what the Position getter returns, so Position is re-raised
            ' without touching the stored spike.
            Case "MaxForward", "MinReverse"
                NotifyPropertyChanged("Position")
            Case "Units"
                NotifyPropertyChanged("PosUnits")
            Case "State"
                MotorStateChanged()
            Case "HardwareInfo"
                UpdateAsymmetricSupport()
        End Select
    End Sub

    ''' <summary>
    ''' Deceleration and DecelRampTime depend on SupportsAsymmetricAcceleration, so a hardware
    ''' change re-raises every derived value, under the same names the setters use.
    ''' </summary>
    Private Sub UpdateAsymmetricSupport()
        NotifyPropertyChanged("Accel")
        NotifyPropertyChanged("Decel")
        NotifyPropertyChanged("TotalTime")
        NotifyPropertyChanged("RampTime")
        NotifyPropertyChanged("DecelRampTime")
    End Sub

    ''' <summary>
    ''' Any spike change marks the movement dirty and re-raises Position. Only a Value change alters
    ''' the distance, and so the ramp and total times.
    ''' </summary>
    Private Sub SpikePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        NotifyPropertyChanged("Position")
        IsDirty = True
        If "Value" = e.PropertyName Then
            NotifyPropertyChanged("RampTime")
            NotifyPropertyChanged("DecelRampTime")
            NotifyPropertyChanged("TotalTime")
        End If
    End Sub

    ''' <summary>
    ''' Subscribed through the Previous setter. A change to the predecessor's Position or its spike
    ''' Value moves this movement's start point, so the timings are re-raised.
    ''' </summary>
    Private Sub PreviousMovementPositionChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "Value" Or e.PropertyName = "Position" Then
            NotifyPropertyChanged("RampTime")
            NotifyPropertyChanged("DecelRampTime")
            NotifyPropertyChanged("TotalTime")
        End If
    End Sub

    ''' <summary>
    ''' Relays the timer's TimeRemaining change as this movement's TimeRemaining.
    ''' </summary>
    Private Sub CountdownTimerChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "TimeRemaining" Then
            NotifyPropertyChanged("TimeRemaining")
        End If
    End Sub

#End Region

#Region " Equality Operators "

    ''' <summary>
    ''' Two movements are equal when their position spike IDs, motor IDs, Speed and Acceleration
    ''' match. Speed and Acceleration use exact Double.Equals rather than the setters' 0.001
    ''' tolerance, and deceleration is not compared. A Nothing operand throws
    ''' NullReferenceException.
    ''' </summary>
    Public Shared Operator =(left as OldMotorMovement, right as OldMotorMovement) As Boolean
        if left.Position.ID <> right.Position.ID Then return False
        if left.Motor.ID <> right.Motor.ID Then return False
        if Not left.Speed.Equals(right.Speed) then return False
        If Not left.Acceleration.Equals(right.Acceleration) Then Return False

        Return True
    End Operator

    ''' <summary>
    ''' Defined as the negation of =; Visual Basic requires the two operators to be declared as a
    ''' pair.
    ''' </summary>
    Public Shared Operator <>(left as OldMotorMovement, right as OldMotorMovement) as boolean
        Return Not (left = right)
    End Operator

#End Region

End Class
End Namespace
