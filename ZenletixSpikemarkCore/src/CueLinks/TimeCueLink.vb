' Links a child cue to a delay measured from the moment its parent cue starts running. The parent
' entering running starts a one-shot timer and a progress timer. Expiry stops both and calls the
' base Execute if the parent is running, complete or unloaded. A parent fault, an e-stop on any
' stagehand moved by the child cue, or a global disable stops the timers without executing. Timer
' callbacks run on thread-pool threads, so Execute and the PercentDone notifications are raised
' there.
Imports System.Threading

Namespace CueLinks
    Public Class TimeCueLink
        Inherits BaseCueLink
        ''' <summary>
        ''' Blocks a second StartTimer while the timer is pending; StopTimer clears it.
        ''' </summary>
        Private _timerStarted As Boolean
        Private _timer As Timer
        Private _percentDoneTimer As Timer
        ''' <summary>
        ''' Progress from 0 to about 1, raised by 0.01 on each tick of _percentDoneTimer.
        ''' </summary>
        Private _percentDone As Double
        Private _timeDelay As Double

        Public Sub New(parentCue As Cue, childCue As Cue)
            MyBase.New(parentCue, childCue)
            AddHandler _parentCue.PropertyChanged, AddressOf ParentCuePropertyChanged
            AddHandler SharedGlobalCueLink.Instance.PropertyChanged, AddressOf GlobalLinkChanged
            _timer = New Timer(AddressOf TimerExpired)
            _percentDoneTimer = New Timer(AddressOf UpdatePercentDone)
        End Sub

        Public Property PercentDone As Double
            Get
                Return _percentDone
            End Get
            Private Set(value As Double)
                ' Notifies on every tick, with no change check.
                _percentDone = value
                NotifyPropertyChanged("PercentDone")
            End Set
        End Property

        Public Overrides Property ParentCue As Cue
            Get
                Return MyBase.ParentCue
            End Get
            Set(ByVal value As Cue)
                If value Is _childCue Then
                    Throw New Exception("Parent cue and child cue cannot be the same.")
                Else
                    If value IsNot _parentCue Then
                        ' Both the current parent and value must be non-Nothing, since handlers
                        ' are moved without checks.
                        RemoveHandler _parentCue.PropertyChanged, AddressOf ParentCuePropertyChanged
                        _parentCue = value
                        AddHandler _parentCue.PropertyChanged, AddressOf ParentCuePropertyChanged
                        NotifyPropertyChanged("ParentCue")
                    End If
                End If
            End Set
        End Property

        Public Property DelaySeconds As Double
            Get
                Return _timeDelay
            End Get
            Set(ByVal value As Double)
                ' Changes under 0.001 s are ignored; a new delay applies at the next StartTimer,
                ' not to a timer already running.
                If Not _timeDelay.AreEqual(value, 0.001) Then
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
            RemoveHandler _parentCue.PropertyChanged, AddressOf ParentCuePropertyChanged
            RemoveHandler SharedGlobalCueLink.Instance.PropertyChanged, AddressOf GlobalLinkChanged
            RemoveHandler _childCue.PropertyChanged, AddressOf ChildCuePropertyChanged
            ' StopTimer runs before Dispose so that the stagehand handlers come off and the status
            ' returns to Idle.
            If _timer IsNot Nothing Then
                StopTimer()
                _timer.Dispose()
                _percentDoneTimer.Dispose()
            End If
        End Sub

        Private Sub StartTimer()
            ' Skips a parent run that has already executed this link, since Execute stores the
            ' RunId.
            If Not _parentCueRunId = _parentCue.RunId Then
                ' Add a handler for each stagehand property so we can terminate the timer
                ' any time there is an e-stop condition.
                For Each _movement In ChildCue.GetChildrenOfType(Of Movements.Movement)()
                    AddHandler _movement.Stagehand.PropertyChanged, AddressOf ChildStagehandPropertyChanged
                Next
                ' Example: a 2.5 s delay gives a one-shot due time of 2500 ms, where period -1
                ' means no repeat, and a progress period of 25 ms, so 100 ticks of 0.01 bring
                ' PercentDone to about 1.0 at expiry. CInt rounds both millisecond values.
                _timer.Change(CInt(_timeDelay * 1000), -1)
                PercentDone = 0
                _percentDoneTimer.Change(0, CInt(_timeDelay * 10))
                LinkStatus = CueLinkStatus.Loaded
                _timerStarted = True
            End If
        End Sub

        Private Sub StopTimer()
            For Each _movement In ChildCue.GetChildrenOfType(Of Movements.Movement)()
                RemoveHandler _movement.Stagehand.PropertyChanged, AddressOf ChildStagehandPropertyChanged
            Next
            ' Exceptions from Change, for example on an already disposed timer, are swallowed so
            ' that the status and flag below are still reset.
            Try
                _timer.Change(-1, -1)
                _percentDoneTimer.Change(-1, -1)
            Catch ex As Exception
            End Try
            LinkStatus = CueLinkStatus.Idle
            _timerStarted = False
        End Sub

        Private Sub TimerExpired(ByVal state As Object)
            ' Stopping first clears _timerStarted and removes the e-stop handlers before the child
            ' is loaded.
            StopTimer()
            ' The parent must still be running, complete or unloaded when the delay ends;
            ' otherwise only a log entry is written.
            If _parentCue.Status = MovementStateEnum.running Or _parentCue.Status = MovementStateEnum.complete Or _parentCue.Status = MovementStateEnum.unloaded Then
                Execute()
            Else
                ActivityLog.Instance.AddLogItem(New LogItem(Me, "Time-link timer did not execute cue because parent cue status was not running or complete.", TraceEventType.Information))
            End If
        End Sub

        Private Sub UpdatePercentDone(ByVal state As Object)
            ' Not reset on stop, so a stopped link keeps showing its partial progress until
            ' StartTimer sets it back to 0.
            PercentDone += 0.01
        End Sub

        ''' <summary>
        ''' When a child stagehand has an e-stop situation, the timer should end.
        ''' </summary>
        Private Sub ChildStagehandPropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
            ' Only single motors are watched for State; a MotorGroup passes the Motor type test
            ' and is excluded explicitly.
            If TypeOf sender Is Motor Then
                If Not TypeOf sender Is MotorGroup Then
                    Dim _motor As Motor = CType(sender, Motor)
                    If e.PropertyName.Equals("State") Then
                        If _motor.State Is _motor.States(MotorStates.MotorState.MotorStateEnum.EStop) Then
                            StopTimer()
                            ActivityLog.Instance.AddLogItem(New LogItem(Me, "E-stop killed time link.", TraceEventType.Information))
                        End If
                    End If
                End If
            End If
            If TypeOf sender Is Fx Then
                Dim _fx As Fx = CType(sender, Fx)
                If e.PropertyName.Equals("FxState") Then
                    If _fx.FxState Is _fx.states(FxStates.FxState.FxStateEnum.EStop) Then
                        StopTimer()
                        ActivityLog.Instance.AddLogItem(New LogItem(Me, "E-stop killed time link.", TraceEventType.Information))
                    End If
                End If
            End If
        End Sub

        Private Sub ParentCuePropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
            If e.PropertyName.Equals("Status") Then
                ' A start is attempted only on a Status change to running, with links enabled and
                ' no timer already pending.
                If _parentCue.Status = MovementStateEnum.running And AllLinksEnabled And Not _timerStarted Then
                    StartTimer()
                    ActivityLog.Instance.AddLogItem(New LogItem(Me, "Starting time-link timer. ", TraceEventType.Information))
                ElseIf _parentCue.Status = MovementStateEnum.faulted Then
                    StopTimer()
                    ActivityLog.Instance.AddLogItem(New LogItem(Me, "Parent cue faulted.  Timer disabled.", TraceEventType.Information))
                End If
            End If
        End Sub

        Private Sub GlobalLinkChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
            If e.PropertyName = "AllLinksEnabled" Then
                ' Re-enabling does not restart a stopped timer; the parent has to enter running
                ' again.
                If Not _allLinksEnabled Then
                    StopTimer()
                End If
            End If
        End Sub

    End Class

End Namespace
