' Represents one motor's share of a cue: it holds a target position, speed, acceleration and
' deceleration, and derives ramp and total times from them through TrajectoryCalculation. Edits to
' a time go back through SetDuration, which solves new speed and acceleration values. The instance
' listens to its motor, the motor's Position and Speed objects, its target Spike, the previous
' movement in the motor's list and a CountdownTimer, and turns their changes into its own
' property-change notifications. Status is looked up from the motor's state in one of two tables.
' Most edits made while loaded call Load so the motor gets the new values.
Imports System.ComponentModel
Imports System.Windows.Data

Public Class MotorMovement
    Inherits Movement

#Region "Constructors"

    ''' <summary>
    ''' Lock handed to BindingOperations.EnableCollectionSynchronization, so WPF bindings take it
    ''' when they read MovementStats from another thread.
    ''' </summary>
    Private ReadOnly _movementStatsLock As New Object

    ''' <summary>
    ''' This constructor is used when the motor movement is being generated directly from the respective cue.
    ''' </summary>
    Public Sub New(motor As Motor, cue As Movement, Optional inGroup As Boolean = False)
        ' Must come first: it sets _motor and _cue, and InsertOrdered and the ID getter read _cue.
        Me.New(cue, motor)
        _motor.Movements.InsertOrdered(Me)
        _speed = _motor.Speed.DefaultValue
        _accel = _motor.Speed.DefaultAccel
        _decel = _motor.Speed.DefaultDecel
        ' Only a movement created outside a group adds itself to the cue here; with inGroup True
        ' the cue's list is left untouched.
        If Not inGroup Then
            _cue.Add(Me)
        End If
    End Sub

    ''' <summary>
    ''' This constructor is only meant to be used when creating a clone of the movement
    ''' </summary>
    Public Sub New(cue As Movement, motor As Motor)
        _motor = motor
        _cue = cue
        ' The target starts at the motor's current position, so a movement that is its own
        ' Previous has zero travel distance.
        _position = New Spikes.Spike(_motor.Position.Value)

        ' CountdownTimerChanged relays the timer's TimeRemaining changes as this movement's own.
        _countdownTimer = New CountdownTimer(Me)
        AddHandler _countdownTimer.PropertyChanged, AddressOf CountdownTimerChanged

        ' Assigned through the property so "MovementStats" is raised; synchronization is then
        ' registered on this particular collection instance.
        MovementStats = New ObjectModel.ObservableCollection(Of List(Of DriveStats))
        BindingOperations.EnableCollectionSynchronization(_movementStats, _movementStatsLock)

        ' Must run before MotorStateChanged, which reads _motor.State from these dictionaries.
        InitMovementStates()
        MotorStateChanged()
        ' All three motor sources share one handler, which switches only on the property name, so
        ' a name raised by any of them takes the same branch.
        AddHandler _motor.PropertyChanged, AddressOf MotorPropertyChanged
        AddHandler _motor.Position.PropertyChanged, AddressOf MotorPropertyChanged
        AddHandler _motor.Speed.PropertyChanged, AddressOf MotorPropertyChanged
        AddHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
    End Sub

#End Region

#Region "Fields"

    ''' <summary>
    ''' Movement status for each motor state while this is the motor's CurrentMovement. Keys are the
    ''' MotorState objects held in _motor.States.
    ''' </summary>
    Dim _currentStates As Dictionary(Of MotorStates.MotorState, MovementStateEnum)
    ''' <summary>
    ''' Same mapping, used while this is the motor's LoadedMovement.
    ''' </summary>
    Dim _loadedStates As Dictionary(Of MotorStates.MotorState, MovementStateEnum)

    Dim _countdownTimer As CountdownTimer

    Dim _movementStats As ObjectModel.ObservableCollection(Of List(Of DriveStats))
    Dim _motor As Motor
    Dim _cue As Movement

    Dim _accel As Double
    ''' <summary>
    ''' Raw stored deceleration; 0 means "unset", and the Deceleration and DecelRampTime getters
    ''' then fall back to the acceleration values.
    ''' </summary>
    Dim _decel As Double
    Dim _position As Spikes.Spike
    Dim _speed As Double

#End Region

#Region "Properties"

    Public Property MovementStats As ObjectModel.ObservableCollection(Of List(Of DriveStats))
        Get
            Return _movementStats
        End Get
        Set(value As ObjectModel.ObservableCollection(Of List(Of DriveStats)))
            _movementStats = value
            NotifyPropertyChanged("MovementStats")
        End Set
    End Property

    Public ReadOnly Property Motor As Motor
        Get
            Return _motor
        End Get
    End Property

    ''' <summary>
    ''' The motor is exposed as the Stagehand, so base-class code that works with stagehands reaches
    ''' this motor.
    ''' </summary>
    Public Overrides ReadOnly Property Stagehand As Stagehand
        Get
            Return _motor
        End Get
    End Property

    Public Overrides ReadOnly Property Parent As Movement
        Get
            Return _cue
        End Get
    End Property

    ''' <summary>
    ''' All movements of one cue share the cue's ID. ParentIDChanged re-sorts the motor's list when
    ''' that ID changes.
    ''' </summary>
    Public Overrides Property ID As Double
        Get
            Return _cue.ID
        End Get
        Set(value As Double)
            Throw New InvalidOperationException("Can't set ID on MotorMovement. Set ID on parent cue instead.")
        End Set
    End Property

    ''' <summary>
    ''' Fixed to the motor's Movements list, where the first constructor inserted this movement.
    ''' </summary>
    Public Overrides Property Owner As IMovementList
        Get
            Return _motor.Movements
        End Get
        Set(value As IMovementList)
            Throw New InvalidOperationException("Cannot change owner of movement after creation.")
        End Set
    End Property

    ''' <summary>
    ''' When Previous is Me, GetPreviousPosition and GetTravelDistance start from the motor's live
    ''' position. No handler is attached to itself.
    ''' </summary>
    Public Overrides Property Previous As Movement
        Get
            Return MyBase.Previous
        End Get
        Set(ByVal value As Movement)
            ' Reference comparison: setting the same movement again raises nothing.
            If value IsNot _prevMovement Then
                If _prevMovement IsNot Nothing AndAlso _prevMovement IsNot Me Then
                    RemoveHandler _prevMovement.PropertyChanged, AddressOf PreviousMovementPositionChanged
                End If
                _prevMovement = value
                If _prevMovement IsNot Nothing AndAlso _prevMovement IsNot Me Then
                    AddHandler _prevMovement.PropertyChanged, AddressOf PreviousMovementPositionChanged
                End If
                NotifyPropertyChanged("Previous")
                ' The start position comes from Previous, so both derived times may change.
                NotifyPropertyChanged("TotalTime")
                NotifyPropertyChanged("RampTime")
            End If
        End Set
    End Property

    Public Overrides Property TotalTime As Double
        Get
            ' Any of the three within 0.001 of zero yields 0. For example, a Speed of 0.0005 gives
            ' a TotalTime of 0. Or evaluates all three checks.
            If Doubles.AreEqual(Speed, 0, 0.001) Or Doubles.AreEqual(Acceleration, 0, 0.001) Or _
                Doubles.AreEqual(Deceleration, 0, 0.001) Then
                Return 0
            Else
                Dim prevMoveValue = GetPreviousPosition()

                Return CalculateTotalRunningTime(prevMoveValue)
            End If
        End Get
        Set(value As Double)
            ' Keeps both current ramp times and solves new speed, accel and decel for the
            ' requested duration. If SetDuration rejects a zero result, the values stay as they
            ' were.
            SetDuration(RampTime, DecelRampTime, value)
            NotifyPropertyChanged("TotalTime")
            NotifyPropertyChanged("RampTime")
            If Status = MovementStateEnum.loaded Then
                Load()
            End If
        End Set
    End Property

    Public Overrides Property RampTime As Double
        Get
            ' The accel ramp depends only on Speed and Acceleration. DecelRampTime calls the same
            ' routine with the speed and zero arguments swapped.
            Return TrajectoryCalculation.CalculateRampTime(Speed, Acceleration, 0)
        End Get
        Set(value As Double)
            ' Keeps accel ramp plus decel ramp within TotalTime. For example, with a request of 3,
            ' a decel ramp of 2 and a total of 4, the sum 5 exceeds 4, so the ramp becomes 2.
            value = BoundToValidRampTime(value, DecelRampTime, TotalTime)
            SetDuration(value, DecelRampTime, TotalTime)

            NotifyPropertyChanged("TotalTime")
            NotifyPropertyChanged("RampTime")
            NotifyPropertyChanged("DecelRampTime")
            If Status = MovementStateEnum.loaded Then
                Load()
            End If
            ' On symmetric hardware the decel ramp follows. That setter runs SetDuration again
            ' against the new accel ramp.
            If Not _motor.HardwareInfo.SupportsAsymmetricAcceleration Then
                DecelRampTime = value
            End If

        End Set
    End Property

    Public Overrides Property DecelRampTime As Double
        Get
            ' An unset _decel, or hardware without asymmetric support, makes the decel ramp mirror
            ' RampTime.
            If Doubles.AreEqual(0, _decel, 0.001) Then
                Return RampTime
            Else
                If Motor.HardwareInfo.SupportsAsymmetricAcceleration Then
                    Return TrajectoryCalculation.CalculateRampTime(0, Deceleration, Speed)
                Else
                    Return RampTime
                End If
            End If
        End Get
        Set(value As Double)
            value = BoundToValidRampTime(value, RampTime, TotalTime)
            SetDuration(RampTime, value, TotalTime)

            NotifyPropertyChanged("TotalTime")
            NotifyPropertyChanged("RampTime")
            NotifyPropertyChanged("DecelRampTime")
            If Status = MovementStateEnum.loaded Then
                Load()
            End If
        End Set
    End Property

    Public Overrides Property Acceleration As Double
        Get
            Return _accel
        End Get
        Set(value As Double)
            ' Takes the absolute value and caps it at _motor.Speed.Max.
            Dim newValue = BoundToValidAccel(value)

            ' The second test makes a clamped request always notify, so a bound editor snaps back
            ' even if the stored value did not move. For example, with stored 5, max 5 and a
            ' request of 8, newValue is 5, which equals the stored value but differs from 8, so
            ' the branch runs.
            If Doubles.AreNotEqual(newValue, _accel, 0.001) Or Doubles.AreNotEqual(newValue, value, 0.001) Then
                _accel = newValue
                NotifyPropertyChanged("Accel")
                NotifyPropertyChanged("TotalTime")
                NotifyPropertyChanged("RampTime")
                IsDirty = True
                If Status = MovementStateEnum.loaded Then
                    Load()
                End If
                ' Symmetric hardware keeps _decel equal to _accel through the Deceleration setter.
                If Not _motor.HardwareInfo.SupportsAsymmetricAcceleration Then
                    Deceleration = _accel
                End If
            End If
        End Set
    End Property

    Public Overrides Property Deceleration As Double
        Get
            ' On symmetric hardware the stored _decel is ignored and Acceleration is returned.
            If Doubles.AreEqual(0, _decel, 0.001) Then
                Return Acceleration
            Else
                If Motor.HardwareInfo.SupportsAsymmetricAcceleration Then
                    Return _decel
                Else
                    Return Acceleration
                End If
            End If
        End Get
        Set(value As Double)
            Dim newValue = BoundToValidAccel(value)

            If Doubles.AreNotEqual(newValue, _decel, 0.001) Or Doubles.AreNotEqual(newValue, value, 0.001) Then
                _decel = newValue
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

    Public Overrides Property Position As Spikes.Spike
        Get
            ' In range, the stored Spike itself is returned. Out of range, a new Spike at the
            ' limit is returned, so edits to that result do not reach _position.
            Return GetValidPosition(_position)
        End Get
        Set(value As Spikes.Spike)
            ' Nothing and the same instance are ignored. The Spike handler moves to the new object
            ' so that in-place edits of its Value are still seen.
            If value IsNot _position AndAlso value IsNot Nothing Then
                RemoveHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
                _position = value
                AddHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
                NotifyPropertyChanged("Position")
                NotifyPropertyChanged("TotalTime")
                NotifyPropertyChanged("RampTime")
                IsDirty = True
                If Status = MovementStateEnum.loaded Then
                    Load()
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property PosUnits As PositionUnits
        Get
            Return _motor.Position.Units
        End Get
    End Property

    Public Overrides Property Description As String
        Get
            Return _cue.Description
        End Get
        Set(ByVal value As String)
            ' Pass-through to the parent cue, so every movement of the cue reads the same text.
            If _cue.Description <> value Then
                _cue.Description = value
                NotifyPropertyChanged("Description")
            End If
        End Set
    End Property

    Public Overrides Property Speed As Double
        Get
            Return _speed
        End Get
        Set(value As Double)
            ' Negative input becomes its magnitude before the cap. For example, -12 with a Max of
            ' 10 stores 10.
            Dim newValue = BoundToValidSpeed(value)

            If Doubles.AreNotEqual(newValue, _speed, 0.001) Or Doubles.AreNotEqual(newValue, value, 0.001) Then
                _speed = newValue
                NotifyPropertyChanged("Speed")
                NotifyPropertyChanged("TotalTime")
                NotifyPropertyChanged("RampTime")
                IsDirty = True
                If Status = MovementStateEnum.loaded Then
                    Load()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read from the countdown timer; values assigned to the setter are discarded.
    ''' </summary>
    Public Overrides Property TimeRemaining As Double
        Get
            Return _countdownTimer.TimeRemaining
        End Get
        Protected Set(value As Double)
        End Set
    End Property
#End Region

#Region "Methods"

    ' Loads movement into device variables if valid
    Public Overrides Sub Load()
        ' The motor does the work; setters here call Load again after each change while Status is
        ' loaded.
        _motor.LoadMovement(Me)
    End Sub

    ' Clears movement from Drive manager if doesn't match device variables
    Public Overrides Sub UnLoad()
        _motor.UnloadMovement(Me)
    End Sub

    ''' <summary>
    ''' Removing and re-inserting puts this movement at the place in the motor's ordered list that
    ''' matches the cue's new ID.
    ''' </summary>
    Public Overrides Sub ParentIDChanged()
        _motor.Movements.Remove(Me)
        _motor.Movements.InsertOrdered(Me)
        NotifyPropertyChanged("ID")
    End Sub

    Public Overrides Sub UpdateTimeRemaining()
        _countdownTimer.UpdateCountdown()
    End Sub

    ''' <summary>
    ''' Re-reads the predecessor from the motor's ordered list and moves the change handler from the
    ''' old previous movement to the new one.
    ''' </summary>
    Public Overrides Sub PreviousMovementChanged()
        If _prevMovement IsNot Nothing AndAlso _prevMovement IsNot Me Then
            RemoveHandler _prevMovement.PropertyChanged, AddressOf PreviousMovementPositionChanged
        End If
        _prevMovement = _motor.Movements.GetPrevMovement(Me)
        If _prevMovement IsNot Nothing AndAlso _prevMovement IsNot Me Then
            AddHandler _prevMovement.PropertyChanged, AddressOf PreviousMovementPositionChanged
        End If
        NotifyPropertyChanged("TotalTime")
        NotifyPropertyChanged("RampTime")
    End Sub

    Public Overrides Sub Run()
        _motor.RunMovement(Me)
    End Sub

    ''' <summary>
    ''' Three cases. If the movement is neither current nor loaded, it is only inactive or unloaded.
    ''' If it is current, the current table applies, and that branch wins when it is both. Otherwise
    ''' the loaded table applies. A state missing from a table makes Item throw
    ''' KeyNotFoundException.
    ''' </summary>
    Public Sub MotorStateChanged()
        If _motor.CurrentMovement IsNot Me And _
            _motor.LoadedMovement IsNot Me Then
            ' Is compares state objects by reference against the entry in _motor.States.
            If _motor.State Is _motor.States.Item(MotorStates.MotorState.MotorStateEnum.Inactive) Then
                Status = MovementStateEnum.inactive
            Else
                Status = MovementStateEnum.unloaded
            End If
        ElseIf _motor.CurrentMovement Is Me Then
            Status = _currentStates.Item(_motor.State)
        ElseIf _motor.LoadedMovement Is Me Then
            Status = _loadedStates.Item(_motor.State)
        End If
    End Sub

    ''' <summary>
    ''' Both tables have the same keys. They differ in Complete (complete vs unloaded) and the
    ''' running states. A loaded movement stays loaded only in the WithAnotherLoaded variants, and
    ''' is unloaded in the plain running ones. Item assignment overwrites, so a repeated key keeps
    ''' its last value.
    ''' </summary>
    Private Sub InitMovementStates()
        _currentStates = New Dictionary(Of MotorStates.MotorState, MovementStateEnum)
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.Complete)) = MovementStateEnum.complete
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.Disconnected)) = MovementStateEnum.faulted
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.EStop)) = MovementStateEnum.faulted
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.ForwardLimit)) = MovementStateEnum.faulted
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.Idle)) = MovementStateEnum.unloaded
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.GroupJogForward)) = MovementStateEnum.unloaded
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.GroupJogReverse)) = MovementStateEnum.unloaded
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.GroupJogStopped)) = MovementStateEnum.unloaded
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.VelocityJogForward)) = MovementStateEnum.unloaded
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.VelocityJogReverse)) = MovementStateEnum.unloaded
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.VelocityJogStopped)) = MovementStateEnum.unloaded
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.PercentJogForward)) = MovementStateEnum.unloaded
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.PercentJogReverse)) = MovementStateEnum.unloaded
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.PercentJogStopped)) = MovementStateEnum.unloaded
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.MoveToPositionFwd)) = MovementStateEnum.unloaded
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.MoveToPositionRev)) = MovementStateEnum.unloaded
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.MovementLoaded)) = MovementStateEnum.loaded
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.PositionError)) = MovementStateEnum.faulted
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.GroupError)) = MovementStateEnum.faulted
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.ReverseLimit)) = MovementStateEnum.faulted
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.UltimateLimit)) = MovementStateEnum.faulted
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.DriveFault)) = MovementStateEnum.faulted
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.BrakeFault)) = MovementStateEnum.faulted
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.ExternalFault)) = MovementStateEnum.faulted
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.Overweight)) = MovementStateEnum.faulted
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.Underweight)) = MovementStateEnum.faulted
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.LoadCellMismatch)) = MovementStateEnum.faulted
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.XGroove)) = MovementStateEnum.faulted
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.FwdInterlock)) = MovementStateEnum.faulted
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.RevInterlock)) = MovementStateEnum.faulted
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.AllStopInterlock)) = MovementStateEnum.faulted
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.RunningFwdStrictTiming)) = MovementStateEnum.running
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.RunningFwdStrictTimingWithAnotherLoaded)) = MovementStateEnum.running
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.RunningFwdTargetTolerance)) = MovementStateEnum.running
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.RunningFwdTargetToleranceWithAnotherLoaded)) = MovementStateEnum.running
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.RunningRevStrictTiming)) = MovementStateEnum.running
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.RunningRevStrictTimingWithAnotherLoaded)) = MovementStateEnum.running
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.RunningRevTargetTolerance)) = MovementStateEnum.running
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.RunningRevTargetToleranceWithAnotherLoaded)) = MovementStateEnum.running
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.SoftStopping)) = MovementStateEnum.faulted
        _currentStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.Inactive)) = MovementStateEnum.inactive

        _loadedStates = New Dictionary(Of MotorStates.MotorState, MovementStateEnum)
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.Complete)) = MovementStateEnum.unloaded
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.Disconnected)) = MovementStateEnum.faulted
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.EStop)) = MovementStateEnum.faulted
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.ForwardLimit)) = MovementStateEnum.faulted
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.Idle)) = MovementStateEnum.unloaded
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.GroupJogForward)) = MovementStateEnum.unloaded
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.GroupJogReverse)) = MovementStateEnum.unloaded
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.GroupJogStopped)) = MovementStateEnum.unloaded
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.VelocityJogForward)) = MovementStateEnum.unloaded
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.VelocityJogReverse)) = MovementStateEnum.unloaded
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.VelocityJogStopped)) = MovementStateEnum.unloaded
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.PercentJogForward)) = MovementStateEnum.unloaded
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.PercentJogReverse)) = MovementStateEnum.unloaded
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.PercentJogStopped)) = MovementStateEnum.unloaded
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.MoveToPositionFwd)) = MovementStateEnum.unloaded
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.MoveToPositionRev)) = MovementStateEnum.unloaded
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.MovementLoaded)) = MovementStateEnum.loaded
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.PositionError)) = MovementStateEnum.faulted
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.GroupError)) = MovementStateEnum.faulted
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.ReverseLimit)) = MovementStateEnum.faulted
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.XGroove)) = MovementStateEnum.faulted
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.Overweight)) = MovementStateEnum.faulted
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.Underweight)) = MovementStateEnum.faulted
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.LoadCellMismatch)) = MovementStateEnum.faulted
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.FwdInterlock)) = MovementStateEnum.faulted
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.RevInterlock)) = MovementStateEnum.faulted
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.AllStopInterlock)) = MovementStateEnum.faulted
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.RunningFwdStrictTiming)) = MovementStateEnum.unloaded
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.RunningFwdStrictTimingWithAnotherLoaded)) = MovementStateEnum.loaded
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.RunningFwdTargetTolerance)) = MovementStateEnum.unloaded
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.RunningFwdTargetToleranceWithAnotherLoaded)) = MovementStateEnum.loaded
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.RunningRevStrictTiming)) = MovementStateEnum.unloaded
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.RunningRevStrictTimingWithAnotherLoaded)) = MovementStateEnum.loaded
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.RunningRevTargetTolerance)) = MovementStateEnum.unloaded
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.RunningRevTargetToleranceWithAnotherLoaded)) = MovementStateEnum.loaded
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.SoftStopping)) = MovementStateEnum.faulted
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.Inactive)) = MovementStateEnum.inactive
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.UltimateLimit)) = MovementStateEnum.faulted
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.DriveFault)) = MovementStateEnum.faulted
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.BrakeFault)) = MovementStateEnum.faulted
        _loadedStates.Item(_motor.States.Item(MotorStates.MotorState.MotorStateEnum.ExternalFault)) = MovementStateEnum.faulted
    End Sub

    ''' <summary>
    ''' Clamps to the range from MinReverse to MaxForward. For example, with MaxForward 100 a target
    ''' of 120 yields a new Spike(100). The forward limit is checked first.
    ''' </summary>
    Public Function GetValidPosition(targetPosition As Spikes.Spike) As Spikes.Spike
        If targetPosition.Value > _motor.Position.MaxForward Then
            Return New Spikes.Spike(_motor.Position.MaxForward)
        ElseIf targetPosition.Value < _motor.Position.MinReverse Then
            Return New Spikes.Spike(_motor.Position.MinReverse)
        Else
            Return targetPosition
        End If
    End Function

    ''' <summary>
    ''' Magnitude capped at the motor's maximum. For example, -3 with a Max of 10 gives 3.
    ''' </summary>
    Public Function BoundToValidSpeed(targetSpeed As Double) As Double
        targetSpeed = Math.Abs(targetSpeed)
        Return Math.Min(targetSpeed, _motor.Speed.Max)
    End Function

    ''' <summary>
    ''' Acceleration uses the same ceiling as speed, _motor.Speed.Max.
    ''' </summary>
    Public Function BoundToValidAccel(targetAccel As Double) As Double
        targetAccel = Math.Abs(targetAccel)
        Return Math.Min(targetAccel, _motor.Speed.Max)
    End Function

    ''' <summary>
    ''' Returns the largest ramp that still fits beside fixedRamp. The result is negative when
    ''' fixedRamp alone exceeds fixedTotalTime: a fixedRamp of 5 with a total of 4 returns -1.
    ''' </summary>
    Public Function BoundToValidRampTime(targetRamp As Double, fixedRamp As Double, fixedTotalTime As Double) As Double
        If targetRamp + fixedRamp <= fixedTotalTime Then
            Return targetRamp
        Else
            Return fixedTotalTime - fixedRamp
        End If
    End Function

    ''' <summary>
    ''' Previous must be set, either to Me or to another movement; Nothing would throw here.
    ''' </summary>
    Public Function GetPreviousPosition() As Double
        If Previous Is Me Then
            Return _motor.Position.Value
        Else
            Return Previous.Position.Value
        End If
    End Function

    ''' <summary>
    ''' Measures from where the motor is now rather than from the previous movement's target.
    ''' </summary>
    Public Overrides Function GetTotalTimeFromCurrentPosition() As Double
        Return CalculateTotalRunningTime(_motor.Position.Value)
    End Function

    ''' <summary>
    ''' The nullable optionals default to Nothing, and If(x, y) fills each omitted one with this
    ''' movement's current value. The target uses the clamped Position.
    ''' </summary>
    Public Function CalculateTotalRunningTime(prevPosition As Double, Optional targetPosition? As Double = Nothing, _
                                              Optional spd? As Double = Nothing, Optional acl? As Double = Nothing, _
                                              Optional dcl? As Double = Nothing) As Double
        spd = If(spd, Speed)
        acl = If(acl, Acceleration)
        dcl = If(dcl, Deceleration)
        targetPosition = If(targetPosition, Position.Value)
        Return TrajectoryCalculation.CalculateTotalRunningTime(prevPosition, targetPosition, spd, acl, dcl)
    End Function

    Public Overrides Sub SetDuration(aRampTime As Double, dRampTime As Double, toteTime As Double)
        ' Travel is measured from the previous target, or from the motor's position when Previous
        ' is Me.
        Dim targetValue = Me.Position.Value
        Dim calcSpeed = TrajectoryCalculation.CalculateSpeedFromTimeValues(GetTravelDistance(targetValue), toteTime, aRampTime, dRampTime)
        Dim ACL = TrajectoryCalculation.CalculateAcceleration(aRampTime, CDbl(calcSpeed))
        Dim DCL = TrajectoryCalculation.CalculateAcceleration(dRampTime, CDbl(calcSpeed))
        ' If any solved value is zero, the whole update is skipped and nothing changes.
        If Not Doubles.IsZero(CDbl(calcSpeed)) AndAlso Not Doubles.IsZero(ACL) AndAlso Not Doubles.IsZero(DCL) Then
            ' Goes through the setters, so each value is clamped, notified, marked dirty and
            ' reloaded if loaded. On symmetric hardware the Acceleration setter also writes
            ' Deceleration before DCL overwrites it.
            Me.Speed = CDbl(calcSpeed)
            Me.Acceleration = ACL
            Me.Deceleration = DCL
        End If
    End Sub

    ''' <summary>
    ''' Same start-point rule as GetPreviousPosition. For example, a previous target of 20 and a
    ''' target of 5 give a distance of 15.
    ''' </summary>
    Public Function GetTravelDistance(targetPosition As Double) As Double
        Dim prevPosition As Double
        If Previous Is Me Then
            prevPosition = _motor.Position.Value
        Else
            prevPosition = Previous.Position.Value
        End If
        Return Math.Abs(targetPosition - prevPosition)
    End Function

    Public Overrides Function ToString() As String
        Return "Movement #" & ID & " Motor: " & Stagehand.Name
    End Function

    ''' <summary>
    ''' Copies from the movement that GetById(newParent) finds in oldMotor's list. It does nothing
    ''' when oldMotor is Nothing or no movement matches.
    ''' </summary>
    Public Sub CloneMove(oldMotor As Motor, newParent As Double)
        If oldMotor IsNot Nothing Then
            Dim motorMove = oldMotor.Movements.GetById(newParent)
            If motorMove IsNot Nothing Then
                CopyFrom(motorMove)
            End If
        End If
    End Sub

    Public Overrides Sub CopyFrom(anotherMovement As Movement)
        ' Throws InvalidCastException unless the source is a MotorMovement.
        Dim motorMove = DirectCast(anotherMovement, MotorMovement)
        ' An in-range source Position is its stored Spike, so both movements then hold the same
        ' Spike object and react to each other's edits of it.
        Position = anotherMovement.Position
        Speed = motorMove.Speed
        Acceleration = motorMove.Acceleration
        ' Copies the source's effective deceleration, which is its Acceleration when its _decel is
        ' unset.
        Deceleration = motorMove.Deceleration
    End Sub

#End Region

#Region "EventIndicatedMethods"

    Private Sub MotorPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            ' Re-applies the raw values through the setters so they are re-clamped to a new
            ' maximum. An unset _decel of 0 stays 0 and raises nothing.
            Case "Max"
                Speed = _speed
                Acceleration = _accel
                Deceleration = _decel
            Case "MaxForward", "MinReverse" ' While both Spikes are the same object, Position must also be updated when Max value changes
                ' The limits change only what the Position getter clamps to; _position itself is
                ' not rewritten.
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
    ''' Hardware support changes what the Deceleration and DecelRampTime getters return, so every
    ''' dependent value is raised. Stored fields stay as they are.
    ''' </summary>
    Private Sub UpdateAsymmetricSupport()
        NotifyPropertyChanged("Accel")
        NotifyPropertyChanged("Decel")
        NotifyPropertyChanged("TotalTime")
        NotifyPropertyChanged("RampTime")
        NotifyPropertyChanged("DecelRampTime")
    End Sub

    ''' <summary>
    ''' Any property change on the target Spike marks the movement dirty; only a change to Value
    ''' affects the times.
    ''' </summary>
    Private Sub SpikePropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        NotifyPropertyChanged("Position")
        IsDirty = True
        If e.PropertyName = "Value" Then
            NotifyPropertyChanged("RampTime")
            NotifyPropertyChanged("DecelRampTime")
            NotifyPropertyChanged("TotalTime")
        End If
    End Sub

    ''' <summary>
    ''' A previous movement raises "Position" from its own setter and Spike handler, and either name
    ''' means this movement's start point moved.
    ''' </summary>
    Private Sub PreviousMovementPositionChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If e.PropertyName = "Value" Or e.PropertyName = "Position" Then
            NotifyPropertyChanged("RampTime")
            NotifyPropertyChanged("DecelRampTime")
            NotifyPropertyChanged("TotalTime")
        End If
    End Sub

    Private Sub CountdownTimerChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If e.PropertyName = "TimeRemaining" Then
            NotifyPropertyChanged("TimeRemaining")
        End If
    End Sub

#End Region

    Public Shared Operator =(left As MotorMovement, right As MotorMovement) As Boolean
        ' Both operands are dereferenced, so neither may be Nothing. Double.Equals is exact, so
        ' values closer than the setters' 0.001 tolerance still count as different.
        If left.Position.ID <> right.Position.ID Then
            Return False
        ElseIf left.Motor.ID <> right.Motor.ID Then
            Return False
        ElseIf Not left.Speed.Equals(right.Speed) Then
            Return False
        ElseIf Not left.Acceleration.Equals(right.Acceleration) Then
            Return False
        Else
            Return True
        End If
    End Operator

    ''' <summary>
    ''' Mirrors the = operator with each result negated, so the two always disagree for the same
    ''' pair.
    ''' </summary>
    Public Shared Operator <>(left As MotorMovement, right As MotorMovement) As Boolean
        If left.Position.ID <> right.Position.ID Then
            Return True
        ElseIf left.Motor.ID <> right.Motor.ID Then
            Return True
        ElseIf Not left.Speed.Equals(right.Speed) Then
            Return True
        ElseIf Not left.Acceleration.Equals(right.Acceleration) Then
            Return True
        Else
            Return False
        End If
    End Operator
End Class
