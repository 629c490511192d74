Imports Zenletix.Logging
Imports Zenletix.SpikemarkCore.Movements

Namespace MotorStates.GroupStates
''' <summary>
''' A group movement is loaded and waiting to run. IsLoaded is the only flag that reports True.
''' </summary>
Public Class GroupMoveLoaded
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
            Return True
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

    'This has to go somewhere. Might as well book it here!
    ''' <summary>
    '''     Load the appropriate movement
    ''' </summary>
    ''' <param name="move"></param>
    Public Overrides Sub BeginLoadMovement(move As Movement)
        ' A new load goes back through a fresh GroupIdle and is replayed there.
        _group.State = New GroupIdle(_group)
        _group.State.BeginLoadMovement(move)
    End Sub

    Public Overrides Sub EndLoadMovement()
        ' Load completion starts the switchboard, and the state stays GroupMoveLoaded.
        _group.HandleSwitchboard(MotorGroup.SwitchboardActionEnum.StartSwitchboard)
    End Sub

    ''' <summary>
    '''     End that movement
    ''' </summary>
    Public Overrides Sub BeginUnloadMovement(move As Movement)
        ' Only the movement that is currently loaded is unloaded, compared by reference. Any other
        ' movement is ignored.
        If _group.LoadedMovement Is move Then
            'Do the local unload
            CType(move, BaseGroupMovement).UnloadChildren()
            ' The state changes before both movement references are cleared.
            _group.State = New GroupIdle(_group)
            _group.PendingMovement = Nothing
            _group.LoadedMovement = Nothing
        End If
    End Sub

    ''' <summary>
    '''     Begin to run the loaded movement
    ''' </summary>
    Public Overrides Sub BeginRunMovement()
        ' When the group may not be grouped, the run request returns without any change.
        If _group.AllowedToBeGrouped = False Then
            Return
        End If
        ' CType throws InvalidCastException if the loaded movement is not a BaseGroupMovement.
        CType(_group.LoadedMovement, BaseGroupMovement).RunChildren()
    End Sub

    'Answer to the group. 
    Public Overrides Sub StartGroupProfile()
        ' The message is the START_MOTION opcode followed by ",1", and it is sent synchronized to
        ' every motor.
        Dim startMessage = String.Format("{0},1", MotorOpcodes.START_MOTION)
        _group.SendSynchronizedMessageToAll(startMessage)
        _motor.EnableOppSent = False
    End Sub


    Public Overrides Sub EndRunMovement()
        ActivityLog.LogInfo(Me, "Movement running")
        ' CurrentMovement is set before the state swap, so GroupMoveRunning starts with it in
        ' place.
        _group.CurrentMovement = _group.LoadedMovement
        _group.State = New GroupMoveRunning(_group)
    End Sub

    Public Overrides Sub BeginGroupFault()
        ActivityLog.LogInfo(Me, "Group faulting 2")
        ' Children are unloaded and the switchboard is terminated before GroupGroupFault is
        ' installed. EndGroupFault then runs on that new state.
        CType(_group.LoadedMovement, BaseGroupMovement).UnloadChildren()
        _group.HandleSwitchboard(MotorGroup.SwitchboardActionEnum.TerminateSwitchboard)
        _group.State = New GroupGroupFault(_group)
        _group.State.EndGroupFault()
    End Sub

    Public Overrides Sub BeginSoftStop()
        ' From this state a soft stop goes straight to GroupIdle. From GroupMoveRunning it goes to
        ' GroupStopping.
        _group.SoftStopChildren()
        _group.HandleSwitchboard(MotorGroup.SwitchboardActionEnum.ScheduleStop)
        _group.State = New GroupIdle(_group)
    End Sub


    Public Overrides ReadOnly Property StateName() As String
        Get
            Return "GroupMoveLoaded"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return String.Format("{0} Movement Loaded", _group.Name)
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
