' Group state for a movement that is running. A second movement can be loaded meanwhile:
' BeginLoadMovement parks it as PendingMovement and loads its children, then EndLoadMovement
' promotes it to LoadedMovement and moves on to GroupMoveRunningWithAnotherLoaded. Completion
' leads to GroupMoveComplete. A group fault ends every motor's group motion and enters
' GroupGroupFault, and a soft stop goes to GroupStopping. Switch, fault and position inputs are
' ignored in this state.
Imports Zenletix.Logging
Imports Zenletix.SpikemarkCore.Movements

Namespace MotorStates.GroupStates
Public Class GroupMoveRunning
    Inherits MotorState
    Private _group As MotorGroup

    Public Sub New(mg As MotorGroup)
        MyBase.New(mg)
        _group = mg
    End Sub

    ''' <summary>
    ''' Only IsRunning reports True here.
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
            Return True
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

    'This has to go somewhere. Might as well book it here!
    ''' <summary>
    '''     Load the appropriate movement
    ''' </summary>
    ''' <param name="move"></param>
    Public Overrides Sub BeginLoadMovement(move As Movement)
        ' A group that is not allowed to be grouped ignores the load entirely, leaving
        ' PendingMovement unchanged.
        If _group.AllowedToBeGrouped = False Then
            Return
        End If
        ' PendingMovement is set before the children load, so EndLoadMovement finds it there.
        _group.PendingMovement = move
        ' The cast throws InvalidCastException if the movement is not a BaseGroupMovement.
        CType(move, BaseGroupMovement).LoadChildren()
    End Sub

    Public Overrides Sub EndLoadMovement()
        ActivityLog.LogInfo(Me, "Movement loaded with another running")
        ' The pending movement becomes LoadedMovement while the current movement keeps running.
        _group.LoadedMovement = _group.PendingMovement
        _group.State = New GroupMoveRunningWithAnotherLoaded(_group)
    End Sub

    Public Overrides Sub BeginMovementCompleted()
        ' The new state is installed first and its EndMovementCompleted then runs, which schedules
        ' the switchboard stop.
        _group.State = New GroupMoveComplete(_group)
        _group.State.EndMovementCompleted()
    End Sub

    Public Overrides Sub BeginUpdateSpeed(accel As Double, decel As Double, speed As Double, targetPosition As Double)
        ' Forwards the new profile to every motor in Motors, not only to ActiveMotors, through
        ' each motor's current state.
        For Each mtr As Motor In _group.Motors
            mtr.State.BeginUpdateSpeed(accel, decel, speed, targetPosition)
        Next
    End Sub

    Public Overrides Sub BeginGroupFault()
        ActivityLog.LogInfo(Me, "Group faulting 1")
        'Just soft stop them all.
        For Each motor As Motor In _group.Motors
            ' Each motor ends its group motion before the group enters GroupGroupFault and runs
            ' that state's EndGroupFault.
            motor.EndGroupMotion()
        Next
        _group.State = New GroupGroupFault(_group)
        _group.State.EndGroupFault()
    End Sub

    Public Overrides Sub BeginSoftStop()
        ' Children are soft-stopped and the switchboard stop is scheduled before the group
        ' switches to GroupStopping.
        _group.SoftStopChildren()
        _group.HandleSwitchboard(MotorGroup.SwitchboardActionEnum.ScheduleStop)
        _group.State = New GroupStopping(_group)
    End Sub

    Public Overrides ReadOnly Property StateName() As String
        Get
            Return "GroupMoveRunning"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return String.Format("{0} Movement Running", _group.Name)
    End Function

    'END of States

    'Default appropriate inputs
    Public Overrides Sub LimitSwitchesChanged()
        'Do nothing
    End Sub

    ''' <summary>
    ''' Ultimate-limit and X-groove changes go unhandled here, like the other inputs below.
    ''' </summary>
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
        'Do nothing.
    End Sub

    Public Overrides Sub LoadCellMismatch()
        'Do nothing
    End Sub


End Class
End Namespace
