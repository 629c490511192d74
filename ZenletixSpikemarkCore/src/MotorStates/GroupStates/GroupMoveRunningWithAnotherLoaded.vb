Imports Zenletix.Logging
Imports Zenletix.SpikemarkCore.Movements

Namespace MotorStates.GroupStates
''' <summary>
''' One movement runs while the next is loaded, so both IsLoaded and IsRunning report True.
''' </summary>
Public Class GroupMoveRunningWithAnotherLoaded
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

    'These have to go somewhere. Guess this is fine.
    ''' <summary>
    '''     End load for the next movement
    ''' </summary>
    Public Overrides Sub EndLoadMovement()
        ' GroupMoveLoaded does not override EndMovementCompleted, so the base MotorState handler
        ' runs on the new state.
        _group.State = New GroupMoveLoaded(_group)
        _group.State.EndMovementCompleted()
    End Sub

    ''' <summary>
    '''     End that movement while it's running
    ''' </summary>
    Public Overrides Sub BeginUnloadMovement(move As Movement)
        ' Unloading the queued movement returns the group to GroupMoveRunning, and the running
        ' movement carries on.
        If _group.LoadedMovement Is move Then
            'Do the local unload
            CType(move, BaseGroupMovement).UnloadChildren()
            _group.State = New GroupMoveRunning(_group)
            _group.PendingMovement = Nothing
            _group.LoadedMovement = Nothing
        End If
    End Sub

    Public Overrides Sub BeginRunMovement()
        If _group.AllowedToBeGrouped = False Then
            Return
        End If
        CType(_group.LoadedMovement, BaseGroupMovement).RunChildren()
    End Sub

    ''' <summary>
    ''' Enable events are ignored while a movement runs with another one loaded.
    ''' </summary>
    Public Overrides Sub BeginEnable()
        'Ignore i think
    End Sub

    Public Overrides Sub EndEnable()
        'Ignore, too. Shouldn't be reporting faults while movements are running.
    End Sub

    'Answer to the group. 
    Public Overrides Sub StartGroupProfile()
        ' This sends the same start message as GroupMoveLoaded, but EnableOppSent is not reset
        ' here.
        Dim startMessage = String.Format("{0},1", MotorOpcodes.START_MOTION)
        _group.SendSynchronizedMessageToAll(startMessage)
    End Sub


    Public Overrides Sub EndRunMovement()
        ActivityLog.LogInfo(Me, "Movement running with another running")
        ' The loaded movement becomes the current one, and LoadedMovement still refers to it
        ' afterwards.
        _group.CurrentMovement = _group.LoadedMovement
        _group.State = New GroupMoveRunning(_group)
    End Sub

    Public Overrides Sub BeginMovementCompleted()
        ' When the running movement completes, the group drops to GroupMoveLoaded because the next
        ' movement is still loaded.
        _group.State = New GroupMoveLoaded(_group)
        _group.State.EndMovementCompleted()
    End Sub

    Public Overrides Sub BeginGroupFault()
        ActivityLog.LogInfo(Me, "Group faulting 3")
        ' The order is: terminate the switchboard, end every motor's group motion, unload the
        ' queued movement, then enter GroupGroupFault.
        _group.HandleSwitchboard(MotorGroup.SwitchboardActionEnum.TerminateSwitchboard)
        'Just soft stop them all.
        For Each motor As Motor In _group.Motors
            motor.EndGroupMotion()
        Next
        CType(_group.LoadedMovement, BaseGroupMovement).UnloadChildren()
        _group.State = New GroupGroupFault(_group)
        _group.State.EndGroupFault()
    End Sub

    Public Overrides Sub BeginSoftStop()
        ' Soft stop unloads the queued movement and passes through GroupStopping while the motors decelerate.
        _group.SoftStopChildren()
        _group.HandleSwitchboard(MotorGroup.SwitchboardActionEnum.ScheduleStop)
        CType(_group.LoadedMovement, BaseGroupMovement).UnloadChildren()
        _group.PendingMovement = Nothing
        _group.LoadedMovement = Nothing
        _group.State = New GroupStopping(_group)
    End Sub

    Public Overrides ReadOnly Property StateName() As String
        Get
            Return "GroupMoveRunningWithAnotherLoaded"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return String.Format("{0} Movement Running With Another Loaded", _group.Name)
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
