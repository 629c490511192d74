' Abstract base for input triggers. It keeps a respond-or-ignore switch that is saved and reported
' to bindings. When it is built, it wires a fixed chain of input trigger actions: cue run and
' stop, cue timing reads and writes, motor movement settings, motor spike values, and motor stop
' and drive reset. The chain is a singly linked list that starts at _headAction and continues
' through each action's NextAction. It ends in an InvalidAction. Subclasses supply the connection
' the trigger is bound to, and ResponseConnection is left for callers to set.
Imports Zenletix.SpikemarkCore.Input
Imports Zenletix.SpikemarkCore.InputTriggers.Actions

Namespace InputTriggers

    ''' <summary>
    ''' <para>Represents any type of trigger and provides the foundation for trigger management by the ManagementManager and
    ''' Ui component.</para>
    ''' </summary>
    Public MustInherit Class BaseTrigger
        Inherits PersistableComponent

        ''' <summary>
        ''' The chain is built here, in the base constructor, so it already exists before any
        ''' derived constructor body runs. Each trigger instance gets its own set of action objects
        ''' instead of sharing one chain.
        ''' </summary>
        Sub New(stagehandProvider As IStagehandManager, cueProvider As ICueManager, cueExecutionManager As CueExecutionManager)
            BuildChain(stagehandProvider, cueProvider, cueExecutionManager)
        End Sub

        ''' <summary>
        ''' Entry point of the action chain. Every other action is reachable only by following
        ''' NextAction from here, so an action that is created but never linked in is unreachable.
        ''' </summary>
        Protected _headAction As IInputTriggerAction

        Public Property ResponseConnection As IConnection

        Private _shouldRespond As Boolean = True
        ''' <summary>
        ''' Defaults to True. The setter does nothing when the value is unchanged, so assigning the
        ''' same value neither marks the trigger dirty for saving nor raises a change notification.
        ''' </summary>
        Public Property ShouldRespond As Boolean
            Get
                Return _shouldRespond
            End Get
            Set(value As Boolean)
                If value <> _shouldRespond Then
                    _shouldRespond = value
                    IsDirty = True
                    NotifyPropertyChanged("ShouldRespond")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Each action receives only the providers it uses. Cue-level actions take the cue
        ''' provider, and run also takes the execution manager. Movement actions take both the cue
        ''' and stagehand providers. Motor-level actions take only the stagehand provider.
        ''' </summary>
        Private Sub BuildChain(stagehandProvider As IStagehandManager, cueProvider As ICueManager, cueExecutionManager As CueExecutionManager)
            Dim doRunCue = New RunCueAction(cueProvider, cueExecutionManager)
            Dim doStopCue = New StopCueAction(stagehandProvider)
            Dim doRequestCueRampTime = New ReadCueRampTimeAction(cueProvider)
            Dim doRequestCueTotalTime = New ReadCueTotalTimeAction(cueProvider)
            Dim doSetCueRampTime = New SetCueRampTimeAction(cueProvider)
            Dim doSetCueTotalTime = New SetCueTotalTimeAction(cueProvider)
            Dim doRequestMotorMovePosition = New ReadMotorMovementPositionAction(cueProvider, stagehandProvider)
            Dim doRequestMotorMoveSpeed = New ReadMotorMovementSpeedAction(cueProvider, stagehandProvider)
            Dim doRequestMotorMoveAcceleration = New ReadMotorMovementAccelerationAction(cueProvider, stagehandProvider)
            Dim doRequestMotorMoveRampTime = New ReadMotorMovementRampTimeAction(cueProvider, stagehandProvider)
            Dim doRequestMotorMoveTotalTime = New ReadMotorMovementTotalTimeAction(cueProvider, stagehandProvider)
            Dim doSetMotorMovePosition1 = New SetMotorMovementScaledPositionAction(cueProvider, stagehandProvider)
            Dim doSetMotorMovePosition2 = New SetMotorMovementPositionAction(cueProvider, stagehandProvider)
            Dim doSetMotorMoveSpeed = New SetMotorMovementSpeedAction(cueProvider, stagehandProvider)
            Dim doSetMotorMoveAcceleration = New SetMotorMovementAccelerationAction(cueProvider, stagehandProvider)
            Dim doSetMotorMoveRampTime = New SetMotorMovementRampTimeAction(cueProvider, stagehandProvider)
            Dim doSetMotorMoveTotalTime = New SetMotorMovementTotalTimeAction(cueProvider, stagehandProvider)
            Dim doRequestMotorMoveSpikePosition = New ReadMotorMovementSpikePositionAction(cueProvider, stagehandProvider)
            Dim doSetMotorMoveSpikePosition = New SetMotorMovementSpikePositionAction(cueProvider, stagehandProvider)
            Dim doRequestMotorMoveSpikeFactor = New ReadMotorMovementSpikeFactorAction(cueProvider, stagehandProvider)
            Dim doSetMotorMoveSpikeFactor = New SetMotorMovementSpikeFactorAction(cueProvider, stagehandProvider)
            Dim doRequestMotorMoveSpikeOffset = New ReadMotorMovementSpikeOffsetAction(cueProvider, stagehandProvider)
            Dim doSetMotorMoveSpikeOffset = New SetMotorMovementSpikeOffsetAction(cueProvider, stagehandProvider)

            Dim doRequestMotorPosition = New ReadMotorPositionAction(stagehandProvider)
            Dim doSetMotorPosition = New SetMotorPositionAction(stagehandProvider)
            Dim doRequestMotorSpikePosition = New ReadMotorSpikePositionAction(stagehandProvider)
            Dim doSetMotorSpikePosition = New SetMotorSpikePositionAction(stagehandProvider)
            Dim doRequestMotorSpikeFactor = New ReadMotorSpikeFactorAction(stagehandProvider)
            Dim doSetMotorSpikeFactor = New SetMotorSpikeFactorAction(stagehandProvider)
            Dim doRequestMotorSpikeOffset = New ReadMotorSpikeOffsetAction(stagehandProvider)
            Dim doSetMotorSpikeOffset = New SetMotorSpikeOffsetAction(stagehandProvider)
            Dim doStopMotor = New StopMotorAction(stagehandProvider)
            Dim doResetMotorDrive = New ResetMotorDriveAction(stagehandProvider)


            ' The linking order differs from the construction order. The unscaled movement
            ' position setter comes before the scaled one. The motor position read sits between
            ' the movement time setters and the movement spike actions. The motor position setter
            ' comes after all spike setters, just ahead of stop and drive reset. A new action must
            ' be placed by rewiring NextAction here.
            _headAction = doRunCue
            doRunCue.NextAction = doStopCue
            doStopCue.NextAction = doRequestCueRampTime
            doRequestCueRampTime.NextAction = doRequestCueTotalTime
            doRequestCueTotalTime.NextAction = doSetCueRampTime
            doSetCueRampTime.NextAction = doSetCueTotalTime
            doSetCueTotalTime.NextAction = doRequestMotorMovePosition
            doRequestMotorMovePosition.NextAction = doRequestMotorMoveSpeed
            doRequestMotorMoveSpeed.NextAction = doRequestMotorMoveAcceleration
            doRequestMotorMoveAcceleration.NextAction = doRequestMotorMoveRampTime
            doRequestMotorMoveRampTime.NextAction = doRequestMotorMoveTotalTime
            doRequestMotorMoveTotalTime.NextAction = doSetMotorMovePosition2
            doSetMotorMovePosition2.NextAction = doSetMotorMovePosition1
            doSetMotorMovePosition1.NextAction = doSetMotorMoveSpeed
            doSetMotorMoveSpeed.NextAction = doSetMotorMoveAcceleration
            doSetMotorMoveAcceleration.NextAction = doSetMotorMoveRampTime
            doSetMotorMoveRampTime.NextAction = doSetMotorMoveTotalTime
            doSetMotorMoveTotalTime.NextAction = doRequestMotorPosition
            doRequestMotorPosition.NextAction = doRequestMotorMoveSpikePosition
            doRequestMotorMoveSpikePosition.NextAction = doSetMotorMoveSpikePosition
            doSetMotorMoveSpikePosition.NextAction = doRequestMotorMoveSpikeFactor
            doRequestMotorMoveSpikeFactor.NextAction = doSetMotorMoveSpikeFactor
            doSetMotorMoveSpikeFactor.NextAction = doRequestMotorMoveSpikeOffset
            doRequestMotorMoveSpikeOffset.NextAction = doSetMotorMoveSpikeOffset
            doSetMotorMoveSpikeOffset.NextAction = doRequestMotorSpikePosition
            doRequestMotorSpikePosition.NextAction = doSetMotorSpikePosition
            doSetMotorSpikePosition.NextAction = doRequestMotorSpikeFactor
            doRequestMotorSpikeFactor.NextAction = doSetMotorSpikeFactor
            doSetMotorSpikeFactor.NextAction = doRequestMotorSpikeOffset
            doRequestMotorSpikeOffset.NextAction = doSetMotorSpikeOffset
            doSetMotorSpikeOffset.NextAction = doSetMotorPosition
            doSetMotorPosition.NextAction = doStopMotor
            doStopMotor.NextAction = doResetMotorDrive
            ' A fresh InvalidAction closes the chain, so following NextAction from the last real
            ' action gives an InvalidAction rather than Nothing.
            doResetMotorDrive.NextAction = New InvalidAction()

        End Sub

        ''' <summary>
        ''' Each concrete trigger decides which input connection it is bound to. BaseTrigger has no
        ''' storage for it and never assigns it.
        ''' </summary>
        Public MustOverride Property TriggerConnection As IInputTriggerConnection

    End Class


End Namespace
