' Group state that batches incremental offsets and applies them as a single group move after a
' delay. BeginIncrementalMove starts the switchboard, creates the timer for the first offset and
' adds each offset to the group's IncrementAmount. When the timer fires, IncrementPosition checks
' every active motor's target against its travel limits, moves them all together, clears the
' amount and stops the timer. A failed check sends the group to GroupIdle through SetGroupState,
' which also clears the amount and the timer. _incrementLock serialises offset updates against the
' timer callback.
Imports Zenletix.Logging
Namespace MotorStates.GroupStates
Public Class GroupIncrementalMovement
    Inherits MotorState
    Private _group As MotorGroup
    ''' <summary>
    ''' Guards IncrementalTimer and the group's IncrementAmount between callers and the timer
    ''' thread.
    ''' </summary>
    Private ReadOnly _incrementLock As New Object()

    Public Sub New(mg As MotorGroup)
        MyBase.New(mg)
        _group = mg
    End Sub

    ''' <summary>
    ''' All five status flags report False while the group is in this state.
    ''' </summary>
    Public Overrides ReadOnly Property IsIdle() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property IsLoaded() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property IsRunning() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property IsComplete() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property IsFaulted() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Sub BeginGroupFault()
        'Not needed now, may be needed later
    End Sub

    ''' <summary>
    ''' Nothing while no batch is pending; it is set by the first offset and cleared by
    ''' EndIncrementalTimer.
    ''' </summary>
    Public Property IncrementalTimer() As Threading.Timer

    Public Overrides Sub BeginIncrementalMove(offset As Double, Optional delayStartMS As Integer = 700)
        ' The switchboard is started on every call, before the lock is taken.
        _group.HandleSwitchboard(MotorGroup.SwitchboardActionEnum.StartSwitchboard)
        SyncLock _incrementLock
            ' Only the first offset in a batch creates the timer, so later offsets add to the same
            ' pending move instead of restarting the delay; offsets 2 and 3 arriving within 700 ms
            ' give one move of 5.
            If IncrementalTimer Is Nothing Then
                IncrementalTimer = New Threading.Timer(AddressOf IncrementPosition, Nothing, delayStartMS, delayStartMS)
            End If
            _group.IncrementAmount += offset
        End SyncLock
    End Sub

    ''' <summary>
    ''' Ends jog begun by BeginStartJog
    ''' </summary>
    Public Overrides Sub BeginEndJog()
        For Each motor As Motor In _group.ActiveMotors
            motor.EndGroupJog()
        Next
        _group.HandleSwitchboard(MotorGroup.SwitchboardActionEnum.ScheduleStop)
        SetGroupState(New GroupIdle(_group))
    End Sub

    Private Sub IncrementPosition(state As Object)
        SyncLock _incrementLock
        If _group.IsSimulating = False Then
            ' Outside simulation, a missing or inactive switchboard cancels the whole batch
            ' instead of moving.
            If _group.MySwitchboard Is Nothing OrElse Not _group.MySwitchboard.IsActive Then
                SetGroupState(New GroupIdle(_group))
                Return
            End If
        End If
        For Each motor As Motor In _group.ActiveMotors
            ' For example, Value 10 and IncrementAmount 5 give 15, which must lie between
            ' MinReverse and MaxForward for every active motor.
            Dim desiredPosition As Double = motor.Position.Value + _group.IncrementAmount
            If desiredPosition > motor.Position.MaxForward Then
                ActivityLog.LogInfo(Me, String.Format("Aborting move because {0} can't jog to {1}", motor.Name, desiredPosition))
                SetGroupState(New GroupIdle(_group))
                Return
            ElseIf desiredPosition < motor.Position.MinReverse Then
                ActivityLog.LogInfo(Me, String.Format("Aborting move because {0} can't jog to {1}", motor.Name, desiredPosition))
                SetGroupState(New GroupIdle(_group))
                Return
            End If
        Next
        ' Runs only after every motor has passed the check, so no motor moves unless all of them
        ' can.
        For Each motor As Motor In _group.ActiveMotors
            motor.MoveToPositionAsGroup(motor.Position.Value + _group.IncrementAmount)
        Next
        ' The amount is cleared after the moves are commanded, so the next batch starts from zero;
        ' the group state is not changed here.
        _group.IncrementAmount = 0.0
        EndIncrementalTimer()
        End SyncLock
    End Sub

    Private Sub EndIncrementalTimer()
        Try
            ' The timer is stopped before it is disposed; any exception, including one from a
            ' Nothing timer, is swallowed so the reset below still runs.
            IncrementalTimer.Change(-1, -1)
            IncrementalTimer.Dispose()
        Catch exception As Exception
            'Not handled
        End Try
        IncrementalTimer = Nothing
    End Sub

    Private Sub SetGroupState(newState As MotorState)
        ' Clears the pending amount and stops the timer before replacing the group's state, so the
        ' new state starts with no leftover batch.
        _group.IncrementAmount = 0.0
        EndIncrementalTimer()
        _group.State = newState
    End Sub

    Public Overrides ReadOnly Property StateName() As String
        Get
            Return "GroupIncMove"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return String.Format("{0} Incremental Movement", _group.Name)
    End Function


    'END of States

    'Default appropriate inputs
    Public Overrides Sub LimitSwitchesChanged()
        'Do nothing
    End Sub

    Public Overrides Sub UltimateLimitSwitchChanged()
        'To handle ultimate limit switch state changes in all states.
    End Sub

    Public Overrides Sub XGrooveSwitchChanged()
        'To handle X-groove limit switch state changes in all states.
    End Sub

    Public Overrides Sub DriveFaultChanged()
        'Do nothing
    End Sub

    Public Overrides Sub BrakeFaultChanged()
        'Do nothing
    End Sub

    Public Overrides Sub ExternalFaultChanged()
        'Do nothing
    End Sub

    Public Overrides Sub FwdInterlockChanged()
        'Do nothing
    End Sub

    Public Overrides Sub RevInterlockChanged()
        'Do nothing
    End Sub

    Public Overrides Sub AllStopInterlockChanged()
        'Do nothing
    End Sub

    Public Overrides Sub EStopChanged(stopped As Boolean)
        'Do nothing
    End Sub

    Public Overrides Sub PositionChanged()
        'Do nothing
    End Sub

    Public Overrides Sub PositionReset()
        'Do nothing
    End Sub

    Public Overrides Sub PositionScaleChanged()
        'Do nothing
    End Sub

    Public Overrides Sub LoadCellStateChanged()
        'Do nothing
    End Sub

    Public Overrides Sub LoadCellMismatch()
        'Do nothing
    End Sub


End Class
End Namespace
