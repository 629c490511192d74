' Starts a child cue from a running parent cue through two kinds of link. MotorPositionCueLink
' fires when a watched motor passes a set position, and TimeCueLink fires after a delay once the
' parent starts running. Both subscribe in their constructors to the parent cue's PropertyChanged
' and to the PropertyChanged of the single link that SharedGlobalCueLink.Instance creates lazily,
' watching it for "AllLinksEnabled". The position link also watches the motor and its Position.
' Execute, the run-id field, the ready flag and LinkStatus come from BaseCueLink, and Deactivate
' detaches every handler again.
Imports System.ComponentModel
Imports System.Threading
Imports Zenletix.SpikemarkCore.Persistence.V2.Models.CueLinks
Imports Zenletix.SpikemarkCore.MotorStates
Imports Zenletix.SpikemarkCore.FxStates
Imports ZENLETIX.Logging


Namespace Persistence.V2.Models.CueLinks
    Public Class MotorPositionCueLink
        Inherits BaseCueLink


        Private _motor As Motor
        ''' <summary>
        ''' Trigger position in the motor's position units; it is 0 until set, and the Position
        ''' setter keeps it inside the watched motor's MinReverse..MaxForward range.
        ''' </summary>
        Private _position As Double

        ''' <summary>
        ''' When motorToWatch is Nothing, the loop takes the first motor of the first MotorGroup in
        ''' Show.Instance.Stagehands, and setting i to Count ends the loop after that match. The
        ''' handlers attached here are the ones Deactivate removes.
        ''' </summary>
        Public Sub New(parentOldCue As OldCue, childOldCue As OldCue, motorToWatch As Motor)
            MyBase.New(parentOldCue, childOldCue)
            If motorToWatch Is Nothing Then
                For i As Integer = 0 To Show.Instance.Stagehands.Count - 1
                    Dim mg As MotorGroup = TryCast(Show.Instance.Stagehands(i), MotorGroup)
                    If mg IsNot Nothing Then
                        motorToWatch = mg.Motors(0)
                        i = Show.Instance.Stagehands.Count
                    End If
                Next
            End If

            _motor = motorToWatch
            ' Both the Position object and the motor itself feed MotorPropertyChanged, but the
            ' crossing checks there run only for a property named "Value".
            AddHandler _motor.Position.PropertyChanged, AddressOf MotorPropertyChanged
            'Hard to know which of these to subscrive to.  value changes on position Stagehand when moving, but often we really want to know when we've stopped moving - this stuff gets edgy around so-called "bump stops"
            AddHandler _motor.PropertyChanged, AddressOf MotorPropertyChanged
            AddHandler _parentOldCue.PropertyChanged, AddressOf ParentCuePropertyChanged
            AddHandler SharedGlobalCueLink.Instance.PropertyChanged, AddressOf GlobalLinkChanged
        End Sub

        Public Overrides Property ParentOldCue As OldCue
            Get
                Return MyBase.ParentOldCue
            End Get
            Set(value As OldCue)
                ' Rejects a parent equal to the child, then moves the ParentCuePropertyChanged
                ' subscription from the old parent to the new one, so status changes are heard
                ' only from the current parent.
                If value Is _childOldCue Then Throw New Exception("Parent cue and child cue cannot be the same.")
                If value IsNot _parentOldCue Then
                    RemoveHandler _parentOldCue.PropertyChanged, AddressOf ParentCuePropertyChanged
                    _parentOldCue = value
                    AddHandler _parentOldCue.PropertyChanged, AddressOf ParentCuePropertyChanged
                    NotifyPropertyChanged("ParentOldCue")
                End If
            End Set
        End Property

        Public Property MotorToWatch As Motor
            Get
                Return _motor
            End Get
            Set(value As Motor)
                ' Moves both subscriptions, on the motor and on its Position, from the old motor
                ' to the new one and marks the link dirty.
                If value IsNot _motor Then
                    RemoveHandler MotorToWatch.PropertyChanged, AddressOf MotorPropertyChanged
                    RemoveHandler _motor.Position.PropertyChanged, AddressOf MotorPropertyChanged
                    _motor = value
                    AddHandler MotorToWatch.PropertyChanged, AddressOf MotorPropertyChanged
                    AddHandler _motor.Position.PropertyChanged, AddressOf MotorPropertyChanged
                    NotifyPropertyChanged("MotorToWatch")
                    IsDirty = True
                End If
            End Set
        End Property

        Public Property Position As Double
            Get
                Return _position
            End Get
            Set(value As Double)
                ' Changes smaller than 0.001 are ignored. Otherwise the value is clamped into the
                ' motor's limits before it is stored, notified and marked dirty: with limits -2
                ' and 40, a value of 55 is stored as 40 and -5 as -2.
                If Not (Math.Abs(value - _position) < 0.001) Then
                    Dim positionMax As Double = MotorToWatch.Position.MaxForward
                    Dim positionMin As Double = MotorToWatch.Position.MinReverse
                    Dim clamped As Double
                    clamped = If(value > positionMax, positionMax, value)
                    clamped = If(clamped < positionMin, positionMin, clamped)
                    _position = clamped
                    NotifyPropertyChanged("Position")
                    IsDirty = True
                End If
            End Set
        End Property


        Public Overrides ReadOnly Property LinkType As CueLinkType
            Get
                Return CueLinkType.position
            End Get
        End Property

        ''' <summary>
        ''' Clears _active and detaches every handler the constructor added, plus
        ''' ChildCuePropertyChanged on the child cue. Until this runs, the shared link's event list
        ''' keeps this link reachable and reacting.
        ''' </summary>
        Public Overrides Sub Deactivate()
            _active = False
            RemoveHandler _motor.Position.PropertyChanged, AddressOf MotorPropertyChanged
            RemoveHandler _motor.PropertyChanged, AddressOf MotorPropertyChanged
            RemoveHandler _parentOldCue.PropertyChanged, AddressOf ParentCuePropertyChanged
            RemoveHandler SharedGlobalCueLink.Instance.PropertyChanged, AddressOf GlobalLinkChanged
            RemoveHandler _childOldCue.PropertyChanged, AddressOf Me.ChildCuePropertyChanged
        End Sub

        ''' <summary>
        ''' Acts only while the watched motor has a CurrentMovement, and returns at once when
        ''' _parentCueRunId already equals the parent's RunId.
        ''' </summary>
        Private Sub MotorPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            If _motor.CurrentMovement IsNot Nothing Then
                If _parentCueRunId = _parentOldCue.RunId Then Exit Sub

                If Not AllLinksEnabled Then
                    ActivityLog.LogInfo(Me, "Position link did not load child cue, because all links are disabled.")
                    Exit Sub
                End If

                ' If the child cue is not loaded, non-"Value" changes are logged and dropped, and
                ' "Value" changes pass through with no action. The crossing checks below run only
                ' for a loaded child.
                If ChildOldCue.Status <> MovementStateEnum.loaded Then
                    If Not e.PropertyName.Equals("Value") Then
                        ActivityLog.LogInfo(Me, $"Position link did not load child cue, because child cue state = {ChildOldCue.Status}. Trigger motor state = {_motor.State}. Property change = {e.PropertyName}")
                        Exit Sub
                    End If
                ElseIf e.PropertyName.Equals("Value") Then
                    ' Forward-running states fire once the position reaches or passes the target.
                    ' With _position 100, a reading of 100.2 calls Execute and 99.9 does not, and
                    ' _readyToRun suppresses a repeat call.
                    If (_motor.State Is _motor.States(MotorState.MotorStateEnum.RunningFwdStrictTiming) _
                        Or _motor.State Is _motor.States(MotorState.MotorStateEnum.RunningFwdTargetTolerance) _
                        Or _motor.State Is _motor.States(MotorState.MotorStateEnum.RunningFwdStrictTimingWithAnotherLoaded) _
                        Or _motor.State Is _motor.States(MotorState.MotorStateEnum.RunningFwdTargetToleranceWithAnotherLoaded)) _
                    AndAlso _motor.Position.Value >= _position Then
                        If Not _readyToRun Then Execute()
                    End If

                    ' The reverse check mirrors the forward one: with _position 100, a
                    ' reverse-running motor at 99.8 fires. The two checks are independent, so the
                    ' active direction state decides which can match.
                    If (_motor.State Is _motor.States(MotorState.MotorStateEnum.RunningRevStrictTiming) _
                        Or _motor.State Is _motor.States(MotorState.MotorStateEnum.RunningRevTargetTolerance) _
                        Or _motor.State Is _motor.States(MotorState.MotorStateEnum.RunningRevStrictTimingWithAnotherLoaded) _
                        Or _motor.State Is _motor.States(MotorState.MotorStateEnum.RunningRevTargetToleranceWithAnotherLoaded)) _
                    AndAlso _motor.Position.Value <= _position Then
                        If Not _readyToRun Then Execute()
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' On a Status change to running, with links enabled and the child not already running, the
        ''' link only shows Loaded; executing is left to MotorPropertyChanged.
        ''' </summary>
        Private Sub ParentCuePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            If e.PropertyName.Equals("Status") Then
                If _parentOldCue.Status = MovementStateEnum.running And AllLinksEnabled And Not _childOldCue.Status = MovementStateEnum.running Then
                    LinkStatus = CueLinkStatus.Loaded
                End If
            End If
        End Sub

        ''' <summary>
        ''' Reacts to the shared link's AllLinksEnabled change by reading this link's own
        ''' _allLinksEnabled field: Idle when it is set, Inactive when it is clear.
        ''' </summary>
        Private Sub GlobalLinkChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            If e.PropertyName = "AllLinksEnabled" Then
                If _allLinksEnabled Then LinkStatus = CueLinkStatus.Idle
                If Not _allLinksEnabled Then LinkStatus = CueLinkStatus.Inactive
            End If
        End Sub

    End Class

    Public Class SharedGlobalCueLink
        Inherits BaseCueLink

        Private Shared _cueLink As CompletionCueLink
        ''' <summary>
        ''' Created on first access and then reused; it holds a CompletionCueLink typed as
        ''' BaseCueLink, and its PropertyChanged is the on/off signal every link in this file
        ''' watches.
        ''' </summary>
        Public Shared ReadOnly Property Instance As BaseCueLink
            Get
                If _cueLink Is Nothing Then _cueLink = New CompletionCueLink
                Return _cueLink
            End Get
        End Property

        ''' <summary>
        ''' Deactivate does nothing here, so the shared instance stays live and keeps its
        ''' subscribers' handlers.
        ''' </summary>
        Public Overrides Sub Deactivate()
            'dont do anything
        End Sub
    End Class


    Public Class TimeCueLink
        Inherits BaseCueLink

        Private _timerStarted As Boolean
        ''' <summary>
        ''' One-shot timer that calls TimerExpired DelaySeconds after arming, while
        ''' _percentDoneTimer ticks UpdatePercentDone so PercentDone climbs from 0 to about 1 over
        ''' the same span.
        ''' </summary>
        Private _timer As System.Threading.Timer
        Private _percentDoneTimer As System.Threading.Timer
        Private _percentDone As Double
        Private _timeDelay As Double

        Public Sub New(parentOldCue As OldCue, childOldCue As OldCue)
            MyBase.New(parentOldCue, childOldCue)
            AddHandler _parentOldCue.PropertyChanged, AddressOf ParentCuePropertyChanged
            AddHandler SharedGlobalCueLink.Instance.PropertyChanged, AddressOf GlobalLinkChanged
            ' The callback-only Timer constructor leaves both timers disarmed until StartTimer
            ' calls Change. Callbacks run on thread-pool threads, so PercentDone notifications and
            ' Execute happen off the caller's thread.
            _timer = New Threading.Timer(AddressOf TimerExpired)
            _percentDoneTimer = New Threading.Timer(AddressOf UpdatePercentDone)
        End Sub

        Public Property PercentDone As Double
            Get
                Return _percentDone
            End Get
            Private Set(value As Double)
                _percentDone = value
                NotifyPropertyChanged("PercentDone")
            End Set
        End Property

        Public Overrides Property ParentOldCue As OldCue
            Get
                Return MyBase.ParentOldCue
            End Get
            Set(value As OldCue)
                If value Is _childOldCue Then Throw New Exception("Parent cue and child cue cannot be the same.")
                If value IsNot _parentOldCue Then
                    RemoveHandler _parentOldCue.PropertyChanged, AddressOf ParentCuePropertyChanged
                    _parentOldCue = value
                    AddHandler _parentOldCue.PropertyChanged, AddressOf ParentCuePropertyChanged
                    NotifyPropertyChanged("ParentOldCue")
                End If
            End Set
        End Property

        Public Property DelaySeconds As Double
            Get
                Return _timeDelay
            End Get
            Set(value As Double)
                ' The delay is read only when StartTimer arms the timers, so a change during a
                ' countdown affects only the next parent run.
                If Not Doubles.AreEqual(_timeDelay, value, 0.001) Then
                    _timeDelay = value
                    NotifyPropertyChanged("DelaySeconds")
                    IsDirty = True
                End If
            End Set
        End Property

        Public Overrides ReadOnly Property LinkType As CueLinkType
            Get
                Return CueLinkType.time
            End Get
        End Property

        Public Overrides Sub Deactivate()
            _active = False
            RemoveHandler _parentOldCue.PropertyChanged, AddressOf ParentCuePropertyChanged
            RemoveHandler SharedGlobalCueLink.Instance.PropertyChanged, AddressOf GlobalLinkChanged
            RemoveHandler _childOldCue.PropertyChanged, AddressOf Me.ChildCuePropertyChanged
            ' StopTimer runs before Dispose, because Change on a disposed timer throws
            ' ObjectDisposedException.
            If _timer IsNot Nothing Then
                StopTimer()
                _timer.Dispose()
                _percentDoneTimer.Dispose()
            End If
        End Sub

        Private Sub StartTimer()
            ' Skips arming when _parentCueRunId already equals the parent's RunId.
            If _parentCueRunId = _parentOldCue.RunId Then Exit Sub

            ' Each child movement's stagehand is watched during the countdown so that an E-stop
            ' can cancel it; StopTimer removes these same handlers.
            For Each movement As OldMovement In ChildOldCue.Children
                AddHandler movement.Stagehand.PropertyChanged, AddressOf ChildStagehandPropertyChanged
            Next

            ' The delay is converted to milliseconds, so 1.5 s arms the one-shot at 1500 ms; CInt
            ' throws OverflowException above Integer.MaxValue ms.
            _timer.Change(CInt(_timeDelay * 1000), System.Threading.Timeout.Infinite)

            PercentDone = 0
            ' The period is the delay in ms divided by 100, so 1.5 s ticks every 15 ms and 100
            ' ticks of 0.01 reach 1.0 as the one-shot fires. Under 0.05 s, CInt rounds the period
            ' to 0, and Threading.Timer then ticks only once.
            _percentDoneTimer.Change(0, CInt(_timeDelay * 10))

            LinkStatus = CueLinkStatus.Loaded
            _timerStarted = True
        End Sub

        Private Sub StopTimer()
            For Each movement As OldMovement In ChildOldCue.Children
                RemoveHandler movement.Stagehand.PropertyChanged, AddressOf ChildStagehandPropertyChanged
            Next
            ' Exceptions from Change are swallowed, so stopping always ends by setting Idle and
            ' clearing _timerStarted.
            Try
                _timer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
                _percentDoneTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
            Catch ex As Exception

            End Try

            LinkStatus = CueLinkStatus.Idle
            _timerStarted = False
        End Sub

        Private Sub TimerExpired(state As Object)
            ' StopTimer runs first, so the link is Idle and unsubscribed before Execute. The child
            ' executes when the parent is running, complete or unloaded; any other status is only
            ' logged.
            StopTimer()
            If _parentOldCue.Status = MovementStateEnum.running Or _parentOldCue.Status = MovementStateEnum.complete Or _parentOldCue.Status = MovementStateEnum.unloaded Then
                Execute()
            Else
                ActivityLog.LogInfo(Me, "Time-link timer did not execute cue because parent cue status was not running or complete.")
            End If
        End Sub

        Private Sub UpdatePercentDone(state As Object)
            ' Adds 1% per tick; StartTimer resets it to 0 before each countdown.
            PercentDone += 0.01
        End Sub

        Private Sub ChildStagehandPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            ' MotorGroup is excluded before the cast even though it is a Motor. An E-stop State on
            ' a motor, or an E-stop FxState on an Fx, cancels the countdown without executing the
            ' child.
            If TypeOf sender Is Motor Then
                If TypeOf sender Is MotorGroup Then Exit Sub
                Dim movedMotor As Motor = DirectCast(sender, Motor)
                If e.PropertyName.Equals("State") Then
                    If movedMotor.State Is movedMotor.States(MotorState.MotorStateEnum.EStop) Then
                        StopTimer()
                        ActivityLog.LogInfo(Me, "E-stop killed time link.")
                    End If
                End If
            End If
            If TypeOf sender Is Fx Then
                Dim fxStagehand As Fx = DirectCast(sender, Fx)
                If e.PropertyName.Equals("FxState") Then
                    If fxStagehand.FxState Is fxStagehand.states(FxState.FxStateEnum.EStop) Then
                        StopTimer()
                        ActivityLog.LogInfo(Me, "E-stop killed time link.")
                    End If

                End If
            End If
        End Sub


        Private Sub ParentCuePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            If e.PropertyName.Equals("Status") Then
                ' Starts the countdown on a Status change to running only while links are enabled
                ' and no countdown is active; a faulted parent cancels it.
                If _parentOldCue.Status = MovementStateEnum.running And AllLinksEnabled And Not _timerStarted Then
                    StartTimer()
                    ActivityLog.LogInfo(Me, "Starting time-link timer. ")
                ElseIf _parentOldCue.Status = MovementStateEnum.faulted Then
                    StopTimer()
                    ActivityLog.LogInfo(Me, "Parent cue faulted.  Timer disabled.")
                End If
            End If
        End Sub

        Private Sub GlobalLinkChanged(sender As Object, e As PropertyChangedEventArgs)
            If e.PropertyName = "AllLinksEnabled" Then
                ' Disabling links cancels a running countdown, while re-enabling starts nothing
                ' until the parent's next Status change to running.
                If Not _allLinksEnabled Then StopTimer()
            End If
        End Sub
    End Class
End Namespace
