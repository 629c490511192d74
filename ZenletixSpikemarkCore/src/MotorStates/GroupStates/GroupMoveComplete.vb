Imports Zenletix.SpikemarkCore.Movements

Namespace MotorStates.GroupStates
''' <summary>
''' Reached after a running group movement completes, and only IsComplete is True. Load and jog
''' requests reset the group to GroupIdle first.
''' </summary>
Public Class GroupMoveComplete
    Inherits MotorState
    Private _group As MotorGroup

    Public Sub New(mg As MotorGroup)
        MyBase.New(mg)
        _group = mg
    End Sub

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
            Return True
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
    ''' Schedules the switchboard stop. GroupMoveRunning calls this right after installing this
    ''' state.
    ''' </summary>
    Public Overrides Sub EndMovementCompleted()
        _group.HandleSwitchboard(MotorGroup.SwitchboardActionEnum.ScheduleStop)
    End Sub

    'This has to go somewhere. Guess here is as good as any.
    ''' <summary>
    '''     Load the appropriate movement
    ''' </summary>
    ''' <param name="move"></param>
    Public Overrides Sub BeginLoadMovement(move As Movement)
        ' The load is replayed on _group.State, which is the new GroupIdle, not on Me.
        _group.State = New GroupIdle(_group)
        _group.State.BeginLoadMovement(move)
    End Sub


    Public Overrides Sub BeginStartJog(direction As Integer)
        ' The jog is replayed on the new GroupIdle instance, not on this state.
        _group.State = New GroupIdle(_group)
        _group.State.BeginStartJog(direction)
    End Sub

    Public Overrides ReadOnly Property StateName() As String
        Get
            Return "GroupMoveComplete"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return String.Format("{0} Movement Complete", _group.Name)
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

    ''' <summary>
    ''' Fault and input events are ignored in this state. None of these overrides call the base
    ''' handler.
    ''' </summary>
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
