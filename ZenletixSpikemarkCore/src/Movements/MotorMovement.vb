' Holds the motion parameters for one motor's move to a target spike inside a tree of cues and
' steps, and keeps them consistent with the motor's limits and hardware capabilities. The move's
' start point is the target of the previous movement for the same motor in that tree, or the
' motor's live position when there is none, so travel distance, ramp times and total time all
' depend on neighbouring movements. Setters clamp their input, raise change notifications, mark
' the movement dirty and restart loading when the state is loaded. Handlers on the motor, its
' position and speed settings, the target spike and a countdown timer feed motor state changes
' into this movement's state machine and pass property changes on.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows.Data
Imports Zenletix.SpikemarkCore.SeqAuthoring
Imports Zenletix.SpikemarkCore.GoableStates
Imports Zenletix.SpikemarkCore.Spikes
Imports Zenletix.SpikemarkCore.Triggers
Imports Zenletix.SpikemarkCore.GoableCollections

Namespace Movements

  <Serializable()>
  Public Class MotorMovement
    Inherits Movement

    ''' <summary>
    ''' Starts at Double.MinValue so the first PreviousMovementPositionChanged call sees a
    ''' difference and raises the ramp-time notifications, unless the start position is exactly that
    ''' value.
    ''' </summary>
    Private _cachedPreviousPosition As Double = Double.MinValue
    Private Const SLZ_SIMULATION_STEP_MS As Double = 50.0
    ''' <summary>
    ''' The same object as the base Stagehand, cast once so Motor members can be used without
    ''' repeated casts.
    ''' </summary>
    Private ReadOnly _motor As Motor
    Private _jerk As Double = 0
    Private _accel As Double
    ''' <summary>
    ''' A zero here makes Deceleration and DecelRampTime fall back to the acceleration values.
    ''' </summary>
    Private _decel As Double
    Private _speed As Double
    Private _position As Spike
    Private _countdownTimer As CountdownTimer
    Private _movementStatsLock As Object = New Object
    ''' <summary>
    ''' Guarded by _movementStatsLock through EnableCollectionSynchronization, so WPF bindings can
    ''' observe it when it changes on other threads.
    ''' </summary>
    Private _movementStats As ObservableCollection(Of List(Of DriveStats))

    Public Sub New(ByVal stagehand As Motor)
      MyClass.New(stagehand, Guid.NewGuid)
    End Sub

    Public Sub New(ByVal stagehand As Motor, ByVal guid As Guid)
      MyBase.New(stagehand, guid)

      ' The cast always succeeds because both constructors only accept a Motor, which is passed on
      ' to the base constructor.
      _motor = CType(Me.Stagehand, Motor)

      _speed = _motor.Speed.DefaultValue
      _accel = _motor.Speed.DefaultAccel
      _decel = _motor.Speed.DefaultDecel
      ' The target starts as a new spike at the motor's current position, and the motion
      ' parameters start at the motor's defaults.
      _position = New Spike(_motor.Position.Value)
      _countdownTimer = New CountdownTimer(Me)

      ' The initial state follows whether the motor is active; both branches use the same movement
      ' strategy.
      If _motor.Active Then
        State = New Idle(Me, New GoableStates.Strategies.StagehandMovementStrategy(Me))
      Else
        State = New Inactive(Me, New GoableStates.Strategies.StagehandMovementStrategy(Me))
      End If
      MovementStats = New ObservableCollection(Of List(Of DriveStats))
      BindingOperations.EnableCollectionSynchronization(_movementStats, _movementStatsLock)

      ' The motor, its position settings and its speed settings share one handler that dispatches
      ' on the property name; the spike handler is moved to each new target by SetPosition.
      AddHandler _countdownTimer.PropertyChanged, AddressOf CountdownTimerChanged
      AddHandler _motor.PropertyChanged, AddressOf MotorPropertyChanged
      AddHandler _motor.Position.PropertyChanged, AddressOf MotorPropertyChanged
      AddHandler _motor.Speed.PropertyChanged, AddressOf MotorPropertyChanged
      AddHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
    End Sub

    Public ReadOnly Property Motor() As Motor
      Get
        Return _motor
      End Get
    End Property

    'Returns wrapped string containing the movnment guid and motor info within this mvmt
    Public Overrides ReadOnly Property Name As String
      Get
        Return "Motor movement (" & Guid.ToString & ") for " & _motor.Name & " to " & _position.Value & "."
      End Get
    End Property

    Public Overrides Property TotalTime As Double
      Get
        Dim returnTime As Double
        ' Any zero motion parameter gives a total time of 0 without running the trajectory
        ' calculation.
        If AreEqual(Speed, 0) Or AreEqual(Acceleration, 0) Or AreEqual(Deceleration, 0) Then
          returnTime = 0
        Else
          ' The time is measured from the previous movement's target, not from the motor's live
          ' position.
          returnTime = CalculateTotalRunningTime(GetPreviousPosition)
        End If
        Return returnTime
      End Get
      Set(ByVal value As Double)
        ' Keeps both ramp times and derives a new speed, acceleration and deceleration from the
        ' requested duration.
        SetDuration(AccelRampTime, DecelRampTime, value)
        If State.IsLoaded Then State.BeginLoad()
      End Set
    End Property

    Public Overrides Property AccelRampTime As Double
      Get
        Return TrajectoryCalculation.CalculateRampTime(Speed, Acceleration, 0)
      End Get
      Set(ByVal value As Double)
        ' Clamped so that the two ramps fit in the total time; for example, with a total of 10 and
        ' a decel ramp of 4, a request of 7 becomes 6.
        value = BoundToValidRampTime(value, DecelRampTime, TotalTime)
        SetDuration(value, DecelRampTime, TotalTime)
        If State.IsLoaded Then State.BeginLoad()
        ' Hardware without asymmetric acceleration mirrors the accel ramp onto the decel ramp.
        If Not _motor.HardwareInfo.SupportsAsymmetricAcceleration Then
          DecelRampTime = value
        End If
      End Set
    End Property

    Public Overrides Property DecelRampTime As Double
      Get
        If AreEqual(0, _decel) Then
          Return AccelRampTime
        ElseIf _motor.HardwareInfo.SupportsAsymmetricAcceleration Then
          ' Uses the deceleration with the speed arguments swapped relative to AccelRampTime.
          Return TrajectoryCalculation.CalculateRampTime(0, Deceleration, Speed)
        Else
          Return AccelRampTime
        End If
      End Get
      Set(ByVal value As Double)
        ' Uses the same bound as AccelRampTime, with the accel ramp held fixed.
        value = BoundToValidRampTime(value, AccelRampTime, TotalTime)
        SetDuration(AccelRampTime, value, TotalTime)
        If State.IsLoaded Then State.BeginLoad()
      End Set
    End Property

    Public Property Jerk As Double
      Get
        Return _jerk
      End Get
      Set(ByVal value As Double)
        If Not AreEqual(value, _jerk) Then
          _jerk = value
          NotifyPropertyChanged("Jerk")
        End If
      End Set
    End Property

    Public Overrides Property Acceleration As Double
      Get
        Return _accel
      End Get
      Set(ByVal value As Double)
        Dim validAccel As Double = BoundToValidAccel(value)
        ' The second test also fires when the input had to be clamped; for example, -5 with 5
        ' stored becomes 5, which equals the stored value but not the input, so bound editors are
        ' still told to show the corrected value.
        If AreNotEqual(validAccel, _accel) Or AreNotEqual(validAccel, value) Then
          _accel = validAccel
          NotifyPropertyChanged("Accel")
          NotifyPropertyChanged("TotalTime")
          NotifyPropertyChanged("AccelRampTime")
          RaiseTreeIsUpdatingEvent()
          IsDirty = True
          If State.IsLoaded Then State.BeginLoad()
          ' Deceleration follows acceleration through its own setter, which repeats the clamping,
          ' the notifications and the reload.
          If Not _motor.HardwareInfo.SupportsAsymmetricAcceleration Then
            Deceleration = _accel
          End If
        End If
      End Set
    End Property

    Public Overrides Property Deceleration As Double
      Get
        ' A zero stored deceleration, or hardware without asymmetric support, reports the
        ' acceleration instead.
        If AreEqual(0, _decel) Then
          Return Acceleration
        ElseIf _motor.HardwareInfo.SupportsAsymmetricAcceleration Then
          Return _decel
        Else
          Return Acceleration
        End If
      End Get
      Set(ByVal value As Double)
        Dim validAccel As Double = BoundToValidAccel(value)
        If AreNotEqual(validAccel, _decel) Or AreNotEqual(validAccel, value) Then
          _decel = validAccel
          NotifyPropertyChanged("Decel")
          NotifyPropertyChanged("TotalTime")
          NotifyPropertyChanged("DecelRampTime")
          RaiseTreeIsUpdatingEvent()
          IsDirty = True
          If State.IsLoaded Then State.BeginLoad()
        End If
      End Set
    End Property

    Public Overrides Property Speed As Double
      Get
        Return _speed
      End Get
      Set(ByVal value As Double)
        Dim validSpeed As Double = BoundToValidSpeed(value)
        ' Uses the same clamp-or-change rule as Acceleration; ramp times and total time are
        ' notified because they are derived from the speed.
        If AreNotEqual(validSpeed, _speed) Or AreNotEqual(validSpeed, value) Then
          _speed = validSpeed
          NotifyPropertyChanged("Speed")
          NotifyRampTimesChanged()
          RaiseTreeIsUpdatingEvent()
          IsDirty = True
          If State.IsLoaded Then State.BeginLoad()
        End If
      End Set
    End Property

    Public Overrides Property Position As Spike
      Get
        Return _position
      End Get
      Set(ByVal newPosition As Spike)
        ' Assigning the same spike object or Nothing does nothing; any other spike goes through
        ' SetPosition for clamping and the handler move.
        If newPosition IsNot _position AndAlso newPosition IsNot Nothing Then
          SetPosition(newPosition)
        End If
      End Set
    End Property

    Public Overrides ReadOnly Property TimeRemaining As Double
      Get
        Return _countdownTimer.TimeRemaining
      End Get
    End Property

    Public Property MovementStats As ObservableCollection(Of List(Of DriveStats))
      Get
        Return _movementStats
      End Get
      Set(ByVal mVal As ObservableCollection(Of List(Of DriveStats)))
        _movementStats = mVal
        NotifyPropertyChanged("MovementStats")
      End Set
    End Property

    Public ReadOnly Property IsMovingForward As Boolean
      Get
        ' Equal positions count as not moving forward.
        If Position.Value > GetPreviousPosition() Then
          Return True
        Else
          Return False
        End If
      End Get
    End Property

    'This function may return an invalid SLZ abort time in several cases, some of which may 
    'be completely impossible to detect.  However, if an invalid SLZ abort time is discovered,
    'it will be reported to the user in the speed ramp editor or it will show up as dead space
    'between motor movements in the sequence editor.  Most of its accuracy depends on the 
    'simulation step value chosen, but the current value is set at 50ms to match the MUX step
    'size more closely.
    Public Function SLZAbortTimeMS(pos As Double, spd As Double, acl As Double, dcl As Double) As Double
      ' The start point is always the previous target, while the end point and the rates are taken
      ' from the arguments.
      Return Motor.GetSLZAbortTimeMS(GetPreviousPosition(), pos, spd, acl, dcl)
    End Function

    Public Function GetSLZAbortSpeed(targetPosition As Double) As Double
      Return Motor.GetSLZAbortSpeed(GetPreviousPosition, targetPosition)
    End Function

    Public Overrides Sub CopyFrom(anotherOldMovement As IGoable)
      ' Sources that are not motor movements are ignored.
      Dim anotherMovement As MotorMovement = TryCast(anotherOldMovement, MotorMovement)
      If anotherMovement Is Nothing Then Exit Sub

      Me.Speed = anotherMovement.Speed
      Acceleration = anotherMovement.Acceleration
      ' Deceleration is copied after Acceleration so that it wins on asymmetric hardware; on
      ' symmetric hardware the Acceleration setter has already copied the value.
      Deceleration = anotherMovement.Deceleration
      Dim foundSpike As Spike = Motor.Spikes.FirstOrDefault(Function(x) x.Name = anotherMovement.Position.Name)
      ' A named source spike that exists on this motor is shared by reference. Otherwise the value
      ' is copied: a named current target is replaced by a new spike, while an anonymous one is
      ' updated in place, which triggers SpikePropertyChanged and SetPosition.
      If Not anotherMovement.Position.IsAnonymous And foundSpike IsNot Nothing Then
        Position = foundSpike
      Else
        If Not Position.IsAnonymous Then
          Position = New Spike(anotherMovement.Position.Value)
        Else
          Position.Value = anotherMovement.Position.Value
        End If
      End If

        ' Each DriveStats entry is copied through its copy constructor and appended to the
        ' existing collection rather than replacing it.
        If anotherMovement.MovementStats IsNot Nothing Then
          For Each statsList As List(Of DriveStats) In anotherMovement.MovementStats
            Dim newStatsList As New List(Of DriveStats)
            For Each stat As DriveStats In statsList
              Dim newStat As New DriveStats(stat)
              newStatsList.Add(newStat)
            Next
            MovementStats.Add(newStatsList)
          Next
        End If
    End Sub

    Public Overrides Function Duplicate(Optional ByVal newExecutor As IGoable = Nothing) As IGoable
      ' The duplicate gets a new Guid and copies all parameters, the target and the stats from
      ' this movement.
      Dim newGoable As New MotorMovement(_motor)
      newGoable.CopyFrom(Me)
      Return newGoable
    End Function

    Public Function GetPreviousPosition() As Double
      ' With no executor, or no earlier movement for this motor, the motor's live position is
      ' used.
      If Executor Is Nothing Then Return _motor.Position.Value

      Dim previousMotorMovement As MotorMovement = GetPreviousMotorMovement()
      If previousMotorMovement Is Nothing Then Return _motor.Position.Value

      Return previousMotorMovement.Position.Value
    End Function

    Public Function GetPreviousPositionAsSpike() As Spike
      ' Returns Nothing in the fallback cases, because the motor's live position is not a spike.
      If Executor Is Nothing Then Return Nothing

      Dim previousMotorMovement As MotorMovement = GetPreviousMotorMovement()
      If previousMotorMovement Is Nothing Then Return Nothing

      Return previousMotorMovement.Position
    End Function

    Public Function GetPreviousMotorMovement() As MotorMovement
      ' The base search runs generically on this object's runtime type, so its result can be cast
      ' back.
      Return CType(GetPreviousMovement(), MotorMovement)
    End Function

    Public Function GetNextMotorMovement() As MotorMovement
      If Executor Is Nothing Then Return Nothing

      ' Looks first among the nodes nearest to this movement, then walks forward through the
      ' following cues.
      Dim nextMovement As MotorMovement = GetNearestMatchingDescendentOfType(Of MotorMovement)()
      If nextMovement IsNot Nothing Then Return nextMovement

      Dim seq As Cue = TryCast(GetHead(), Cue)
      If seq Is Nothing Then Return Nothing

      Do Until seq.NextCue Is seq  'the very last cue's next cue is itself; nothing more to search, so
        'false out of the loop
        seq = seq.NextCue
        Dim matchingMovement As MotorMovement = seq.NextCue.GetFirstOfType(Of MotorMovement)(seq, Me)
        If matchingMovement IsNot Nothing Then Return matchingMovement
      Loop

      Return Nothing 'no matching movements were found
    End Function

    Public Function GetOrderdListOfMotorsMovements() As List(Of MotorMovement)
      Dim allMovements As List(Of MotorMovement) = GetOrderedListOfGoables(Of MotorMovement)().ToList()
      ' Keeps only the movements that drive this same motor object, in tree order.
      Return allMovements.Where(Function(move) move.Motor Is _motor).ToList()
    End Function

    Protected Overrides Function RecursivePreviousNodeSearchCriteriaMatch(other As BaseGoable) As Boolean
      Dim otherMovement As MotorMovement = TryCast(other, MotorMovement)
      If otherMovement Is Nothing Then Return False

      'return true if matching Motors
      Return otherMovement.Motor Is _motor
    End Function

    Public Overrides Function GetTotalTimeFromCurrentPosition() As Double
      ' Measures from the motor's live position instead of the previous movement's target.
      Return CalculateTotalRunningTime(_motor.Position.Value)
    End Function

    Public Function CalculateTotalRunningTime(prevPosition As Double, Optional targetPosition As Double? = Nothing, Optional spd As Double? = Nothing, Optional acl As Double? = Nothing, Optional dcl As Double? = Nothing) As Double
      ' Each omitted argument falls back to this movement's current value; for example,
      ' CalculateTotalRunningTime(0) uses Speed, Acceleration, Deceleration and Position.Value.
      spd = If(Not spd.HasValue, Speed, spd)
      acl = If(Not acl.HasValue, Acceleration, acl)
      dcl = If(Not dcl.HasValue, Deceleration, dcl)
      targetPosition = If(Not targetPosition.HasValue, Position.Value, targetPosition)
      Return TrajectoryCalculation.CalculateTotalRunningTime(prevPosition, CDbl(targetPosition), spd.Value, acl.Value, dcl.Value)
    End Function

    Public Overridable Sub SetDuration(aRampTime As Double, dRampTime As Double, toteTime As Double)
      ' The speed comes from the travel distance, the total time and the two ramps; each rate is
      ' then derived from its ramp time and that speed.
      Dim spd = TrajectoryCalculation.CalculateSpeedFromTimeValues(GetTravelDistance(Position.Value), toteTime, aRampTime, dRampTime)
      Dim aValue = TrajectoryCalculation.CalculateAcceleration(aRampTime, spd)
      Dim dValue = TrajectoryCalculation.CalculateAcceleration(dRampTime, spd)
      ' If any derived value is zero, nothing changes and the existing parameters stay; otherwise
      ' the setters run in order and each one may trigger a reload.
      If Not IsZero(spd) AndAlso Not IsZero(aValue) AndAlso Not IsZero(dValue) Then
        Speed = spd
        Acceleration = aValue
        Deceleration = dValue
      End If
    End Sub

    Public Function GetTravelDistance(targetPosition As Double) As Double
      Dim oldPosition As Double = GetPreviousPosition()
      ' Direction is dropped; for example, a previous target of 120 and a new target of 80 give
      ' 40.
      Return System.Math.Abs(targetPosition - oldPosition)
    End Function

    Public Sub CloneMove(oldMotor As Motor, sqStep As SequenceStep)
      If oldMotor Is Nothing OrElse sqStep Is Nothing Then Exit Sub

      ' Copies from every child that drives oldMotor, so with several matches the last one's
      ' parameters win while all of their stats are appended.
      For Each child As Object In sqStep.Children
        Dim mvmnt As MotorMovement = TryCast(child, MotorMovement)
        If mvmnt IsNot Nothing AndAlso mvmnt.Motor Is oldMotor Then Me.CopyFrom(mvmnt)
      Next
    End Sub

    Private Sub SetPosition(newPosition As Spike)
      ' Detached first so that later changes to the old spike no longer reposition this movement.
      RemoveHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
      _position = newPosition
      ' Out-of-range targets are replaced by a new spike at the limit, leaving the given spike
      ' untouched; for example, with MaxForward at 100, a target of 130 becomes a new spike at
      ' 100.
      If _position.Value > _motor.Position.MaxForward Then
        _position = New Spike(_motor.Position.MaxForward)
      End If
      If _position.Value < _motor.Position.MinReverse Then
        _position = New Spike(_motor.Position.MinReverse)
      End If
      AddHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
      NotifyPropertyChanged("Position")
      RaiseTreeIsUpdatingEvent()
      NotifyRampTimesChanged()
      IsDirty = True
      If State.IsLoaded Then State.BeginLoad()

      ' The next movement for this motor starts from this target, so its ramp times and total time
      ' are refreshed.
      Dim nextMovement As MotorMovement = GetNextMotorMovement()
      If nextMovement IsNot Nothing Then
        nextMovement.PreviousMovementPositionChanged()
      End If
    End Sub

    Public Function BoundToValidSpeed(targetSpeed As Double) As Double
      ' The sign is dropped before capping; for example, -30 becomes 30 and is then limited to
      ' Max.
      targetSpeed = System.Math.Abs(targetSpeed)
      Return System.Math.Min(targetSpeed, _motor.Speed.Max)
    End Function

    Public Function BoundToValidAccel(targetAccel As Double) As Double
      targetAccel = System.Math.Abs(targetAccel)
      Return System.Math.Min(targetAccel, _motor.Speed.Max)
    End Function

    Public Function BoundToValidRampTime(targetRamp As Double, fixedRamp As Double, fixedTotalTime As Double) As Double
      If targetRamp + fixedRamp <= fixedTotalTime Then
        Return targetRamp
      Else
        Return fixedTotalTime - fixedRamp
      End If
    End Function

    Public Overrides Sub UpdateTimeRemaining()
      ' The timer's TimeRemaining change comes back through CountdownTimerChanged as a
      ' notification on this movement.
      _countdownTimer.UpdateCountdown()
    End Sub

    Public Sub PreviousMovementPositionChanged()
      Dim prevPos As Double = GetPreviousPosition()
      ' Notifies only when the start point has actually moved since the last call.
      If Not AreEqual(prevPos, _cachedPreviousPosition) Then
        _cachedPreviousPosition = prevPos
        NotifyRampTimesChanged()
      End If
    End Sub

    Protected Overrides Sub ExecutorChanged()
      ' After a move in the tree, the next movement for this motor may have a different start
      ' point.
      Dim nextMovement As MotorMovement = GetNextMotorMovement()
      If nextMovement IsNot Nothing Then
        nextMovement.PreviousMovementPositionChanged()
      End If
    End Sub

    Protected Overridable Sub MotorStateChanged()
      RaiseCalculatingStateEvent()

      ' When the motor is neither running nor holding this movement as loaded, this movement's
      ' state is closed out: completed if running, deactivated if the motor is inactive, and
      ' unloaded otherwise.
      If Not _motor.CurrentMovement Is Me And Not _motor.LoadedMovement Is Me Then
        If State.IsRunning Then
          State.EndComplete()
        ElseIf _motor.IsInactive Then
          State.BeginDeactivate()
        Else
          State.EndUnload()
        End If
      Else
        ' These checks are independent, so one motor state change can drive several transitions in
        ' the order written.
        If _motor.State.IsLoaded And _motor.State.IsRunning Then 'go strategy (not multiple move)
          State.EndLoad()
        End If
        If _motor.State.IsLoaded And Not _motor.State.IsRunning Then 'load strategy (not abort and stop)
          State.EndLoad()
        End If
        If _motor.State.IsRunning And Not _motor.State.IsLoaded Then 'go strategy (multiple move && SLZ && load next can end a goo)
          State.EndGo()
        End If
        If _motor.State.IsComplete Then
          State.EndComplete()
        End If
        If _motor.State.IsFaulted Then
          State.EndFault()
        End If
        ' A soft-stopping motor ends this movement in the fault state, as a real fault does.
        If _motor.IsSoftStoppingState Then
          State.EndFault()
        End If
        If _motor.State.IsInactive Then
          State.BeginDeactivate()
        End If
        If _motor.State.IsIdle Then
          State.EndUnload()
        End If
      End If
    End Sub

    Private Sub MotorPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
      ' A change to either limit reruns SetPosition on the current spike so the target is clamped
      ' into the new range.
      If e.PropertyName = "MaxForward" Then SetPosition(_position)
      If e.PropertyName = "MinReverse" Then SetPosition(_position)
      If e.PropertyName = "State" Then MotorStateChanged()
      If e.PropertyName = "Active" Then
        ' The state is activated before MotorStateChanged so that the sync that follows works from
        ' the active state.
        If State.IsInactive And _motor.Active Then
          State.BeginActivate()
        End If
        MotorStateChanged()
      End If
      If e.PropertyName = "Max" Then
        ' Reassigning the stored values through the setters clamps them to the new maximum and
        ' notifies listeners if clamping changed anything.
        Speed = _speed
        Acceleration = _accel
        Deceleration = _decel
      End If
      If e.PropertyName = "HardwareInfo" Then 'checks to see if AsymmetricAccel has been turned off, if so
        'then update the ramptime properties.
        NotifyPropertyChanged("Decel")
        NotifyRampTimesChanged()
      End If
    End Sub

    Private Sub SpikePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
      ' A change to the target's value reruns clamping, the notifications, the reload and the
      ' refresh of the next movement.
      If e.PropertyName = "Value" Then SetPosition(_position)
    End Sub

    Private Sub CountdownTimerChanged(sender As Object, e As PropertyChangedEventArgs)
      If e.PropertyName = "TimeRemaining" Then NotifyPropertyChanged("TimeRemaining")
    End Sub

    Private Sub NotifyRampTimesChanged()
      ' All three are derived from the speed, the rates and the start and target positions, so
      ' they are always refreshed together.
      NotifyPropertyChanged("AccelRampTime")
      NotifyPropertyChanged("DecelRampTime")
      NotifyPropertyChanged("TotalTime")
    End Sub


  End Class

End Namespace
