' Provides the common base for input triggers: at construction each instance builds its own linked
' chain of OSC actions from the stagehand, cue and playback managers it is given, and keeps only
' the head. Following the chain-of-responsibility shape named in BuildChain, a message starts at
' RunCueAction and moves along NextAction links until some action takes it, ending at an
' InvalidAction. Subclasses supply the connection that delivers triggers. ResponseConnection and
' ShouldRespond are separate settings, and changing ShouldRespond marks the persisted component
' dirty and raises a change notification.
Namespace InputTriggers

    Public MustInherit Class BaseInputTrigger
        Inherits PersistableComponent

        ''' <summary>
        ''' Only reference this class keeps to the chain; every other action is reachable solely
        ''' through NextAction links, so an action left unlinked in BuildChain is never consulted.
        ''' </summary>
        Protected _headAction As Actions.IInputTriggerAction
        ''' <summary>
        ''' Left to each subclass; the base never reads it, so the chain is built without regard to
        ''' how triggers arrive.
        ''' </summary>
        Public MustOverride Property TriggerConnection As IInputTriggerConnection

        ''' <summary>
        ''' BuildChain runs before any subclass constructor body, so the chain already exists when a
        ''' subclass initialises; each trigger gets fresh action instances but shares the manager
        ''' objects passed in.
        ''' </summary>
        Public Sub New(stagehandProvider As IStagehandManager, cueProvider As ICueManager, playbackManager As IPlaybackManager)
            BuildChain(stagehandProvider, cueProvider, playbackManager)
        End Sub


        ''' <summary>
        ''' A plain auto-property, so unlike ShouldRespond, setting it neither marks the component
        ''' dirty nor raises a notification.
        ''' </summary>
        Public Property ResponseConnection As IConnection

        ''' <summary>
        ''' Defaults to True, so a new trigger responds until told otherwise.
        ''' </summary>
        Private _shouldRespond As Boolean = True
        Public Property ShouldRespond As Boolean
            Get
                Return _shouldRespond
            End Get
            Set(value As Boolean)
                ' Returning on an unchanged value avoids a dirty flag and a notification when
                ' nothing changed; for example, setting True on a new trigger does nothing.
                If value = _shouldRespond Then Return
                _shouldRespond = value
                ' Flagging dirty before notifying means listeners reacting to the change already
                ' see the component as needing to be saved.
                IsDirty = True
                NotifyPropertyChanged()
            End Set
        End Property

        ''' <summary>
        ''' Build chain of responsibility of actions.
        ''' </summary>
        ''' <remarks>This is the one place in the application in which concrete actions are all explicited listed...
        ''' </remarks>
        Private Sub BuildChain(stagehandProvider As IStagehandManager, cueProvider As ICueManager, playbackManager As IPlaybackManager)
            'allocate actions
            Dim runCueAction As New Actions.RunCueAction(cueProvider)
            ' Constructor arguments differ by family: cue actions take only the cue manager,
            ' motor-movement actions take the cue and then the stagehand manager, motor actions
            ' take only the stagehand manager, and StopCueAction takes stagehand first and cue
            ' second.
            Dim stopCueAction = New Actions.StopCueAction(stagehandProvider, cueProvider)
            Dim readCueRampTimeAction = New Actions.ReadCueRampTimeAction(cueProvider)
            Dim readCueTotalTimeAction = New Actions.ReadCueTotalTimeAction(cueProvider)
            Dim setCueRampTimeAction = New Actions.SetCueRampTimeAction(cueProvider)
            Dim setCueTotalTimeAction = New Actions.SetCueTotalTimeAction(cueProvider)
            Dim readMotorMovementPositionAction = New Actions.ReadMotorMovementPositionAction(cueProvider, stagehandProvider)
            Dim readMotorMovementSpeedAction = New Actions.ReadMotorMovementSpeedAction(cueProvider, stagehandProvider)
            Dim readMotorMovementAccelerationAction = New Actions.ReadMotorMovementAccelerationAction(cueProvider, stagehandProvider)
            Dim readMotorMovementRampTimeAction = New Actions.ReadMotorMovementRampTimeAction(cueProvider, stagehandProvider)
            Dim readMotorMovementTotalTimeAction = New Actions.ReadMotorMovementTotalTimeAction(cueProvider, stagehandProvider)
            Dim setMotorMovementScaledPositionAction = New Actions.SetMotorMovementScaledPositionAction(cueProvider, stagehandProvider)
            Dim setMotorMovementPositionAction = New Actions.SetMotorMovementPositionAction(cueProvider, stagehandProvider)
            Dim setMotorMovementSpeedAction = New Actions.SetMotorMovementSpeedAction(cueProvider, stagehandProvider)
            Dim setMotorMovementAccelerationAction = New Actions.SetMotorMovementAccelerationAction(cueProvider, stagehandProvider)
            Dim setMotorMovementRampTimeAction = New Actions.SetMotorMovementRampTimeAction(cueProvider, stagehandProvider)
            Dim setMotorMovementTotalTimeAction = New Actions.SetMotorMovementTotalTimeAction(cueProvider, stagehandProvider)

            ' Spike actions for a movement inside a cue take both managers; the motor-level spike
            ' actions further down take only the stagehand manager.
            Dim readMotorMovementSpikePositionAction = New Actions.ReadMotorMovementSpikePositionAction(cueProvider, stagehandProvider)
            Dim setMotorMovementSpikePositionAction = New Actions.SetMotorMovementSpikePositionAction(cueProvider, stagehandProvider)
            Dim readMotorMovementSpikeFactorAction = New Actions.ReadMotorMovementSpikeFactorAction(cueProvider, stagehandProvider)
            Dim setMotorMovementSpikeFactorAction = New Actions.SetMotorMovementSpikeFactorAction(cueProvider, stagehandProvider)
            Dim readMotorMovementSpikeOffsetAction = New Actions.ReadMotorMovementSpikeOffsetAction(cueProvider, stagehandProvider)
            Dim setMotorMovementSpikeOffsetAction = New Actions.SetMotorMovementSpikeOffsetAction(cueProvider, stagehandProvider)

            Dim readMotorPositionAction = New Actions.ReadMotorPositionAction(stagehandProvider)
            Dim setMotorPositionAction = New Actions.SetMotorPositionAction(stagehandProvider)
            Dim readMotorSpikePositionAction = New Actions.ReadMotorSpikePositionAction(stagehandProvider)
            Dim setMotorSpikePositionAction = New Actions.SetMotorSpikePositionAction(stagehandProvider)
            Dim readMotorSpikeFactorAction = New Actions.ReadMotorSpikeFactorAction(stagehandProvider)
            Dim setMotorSpikeFactorAction = New Actions.SetMotorSpikeFactorAction(stagehandProvider)
            Dim readMotorSpikeOffsetAction = New Actions.ReadMotorSpikeOffsetAction(stagehandProvider)
            Dim setMotorSpikeOffsetAction = New Actions.SetMotorSpikeOffsetAction(stagehandProvider)
            Dim stopMotorAction = New Actions.StopMotorAction(stagehandProvider)
            Dim resetMotorDriveAction = New Actions.ResetMotorDriveAction(stagehandProvider)

            ' Playback actions take the playback manager; RunPlaybackAction also receives the cue
            ' manager.
            Dim stopPlaybackAction = New Actions.StopPlaybackAction(playbackManager)
            Dim runPlaybackAction = New Actions.RunPlaybackAction(playbackManager, cueProvider)
            Dim readPlaybackLiveSpeedAction = New Actions.ReadPlaybackLiveSpeedAction(playbackManager)
            Dim setPlaybackLiveSpeedAction = New Actions.SetPlaybackLiveSpeedAction(playbackManager)

            Dim readSequenceStepSpeedAction = New Actions.ReadSequenceStepSpeedAction(cueProvider)
            Dim readSequenceStepAccelerationAction = New Actions.ReadSequenceStepAccelerationAction(cueProvider)
            Dim readSequenceStepDecelerationAction = New Actions.ReadSequenceStepDecelerationAction(cueProvider)
            Dim readSequenceStepAccelRampTimeAction = New Actions.ReadSequenceStepAccelRampTimeAction(cueProvider)
            Dim readSequenceStepDecelRampTimeAction = New Actions.ReadSequenceStepDecelRampTimeAction(cueProvider)
            Dim readSequenceStepTotalTimeAction = New Actions.ReadSequenceStepTotalTimeAction(cueProvider)
            Dim setSequenceStepSpeedAction = New Actions.SetSequenceStepSpeedAction(cueProvider)
            Dim setSequenceStepAccelerationAction = New Actions.SetSequenceStepAccelerationAction(cueProvider)
            Dim setSequenceStepDecelerationAction = New Actions.SetSequenceStepDecelerationAction(cueProvider)
            Dim setSequenceStepAccelRampTimeAction = New Actions.SetSequenceStepAccelRampTimeAction(cueProvider)
            Dim setSequenceStepDecelRampTimeAction = New Actions.SetSequenceStepDecelRampTimeAction(cueProvider)
            Dim setSequenceStepTotalTimeAction = New Actions.SetSequenceStepTotalTimeAction(cueProvider)

            'organize actions into chain of responsibility
            'start with top run action...
            _headAction = runCueAction
            ' Link order, not allocation order, decides the order in which actions see a message;
            ' StopCueAction sits right after RunCueAction and accepts its exact stop addresses
            ' ahead of its pattern check.
            runCueAction.NextAction = stopCueAction
            stopCueAction.NextAction = readCueRampTimeAction
            readCueRampTimeAction.NextAction = readCueTotalTimeAction
            readCueTotalTimeAction.NextAction = setCueRampTimeAction
            setCueRampTimeAction.NextAction = setCueTotalTimeAction

            ' Each of these links closes one family and opens the next; losing any single
            ' assignment cuts off every action after it, down to and including the InvalidAction
            ' fallback.
            setCueTotalTimeAction.NextAction = readMotorMovementPositionAction
            readMotorMovementPositionAction.NextAction = readMotorMovementSpeedAction
            readMotorMovementSpeedAction.NextAction = readMotorMovementAccelerationAction
            readMotorMovementAccelerationAction.NextAction = readMotorMovementRampTimeAction
            readMotorMovementRampTimeAction.NextAction = readMotorMovementTotalTimeAction
            readMotorMovementTotalTimeAction.NextAction = setMotorMovementPositionAction
            ' The chain departs from allocation order here: the plain movement position setter
            ' comes before the scaled one, so it is asked first.
            setMotorMovementPositionAction.NextAction = setMotorMovementScaledPositionAction
            setMotorMovementScaledPositionAction.NextAction = setMotorMovementSpeedAction
            setMotorMovementSpeedAction.NextAction = setMotorMovementAccelerationAction
            setMotorMovementAccelerationAction.NextAction = setMotorMovementRampTimeAction
            setMotorMovementRampTimeAction.NextAction = setMotorMovementTotalTimeAction

            ' ReadMotorPositionAction is linked here, but SetMotorPositionAction comes much later,
            ' after the motor spike setters, so reads and sets of the same quantity need not be
            ' adjacent.
            setMotorMovementTotalTimeAction.NextAction = readMotorPositionAction
            readMotorPositionAction.NextAction = readMotorMovementSpikePositionAction
            readMotorMovementSpikePositionAction.NextAction = setMotorMovementSpikePositionAction
            setMotorMovementSpikePositionAction.NextAction = readMotorMovementSpikeFactorAction
            readMotorMovementSpikeFactorAction.NextAction = setMotorMovementSpikeFactorAction
            setMotorMovementSpikeFactorAction.NextAction = readMotorMovementSpikeOffsetAction
            readMotorMovementSpikeOffsetAction.NextAction = setMotorMovementSpikeOffsetAction
            ' Movement-level spike actions end here and motor-level spike actions begin; both
            ' groups alternate read then set for position, factor and offset.
            setMotorMovementSpikeOffsetAction.NextAction = readMotorSpikePositionAction
            readMotorSpikePositionAction.NextAction = setMotorSpikePositionAction
            setMotorSpikePositionAction.NextAction = readMotorSpikeFactorAction
            readMotorSpikeFactorAction.NextAction = setMotorSpikeFactorAction
            setMotorSpikeFactorAction.NextAction = readMotorSpikeOffsetAction
            readMotorSpikeOffsetAction.NextAction = setMotorSpikeOffsetAction
            setMotorSpikeOffsetAction.NextAction = setMotorPositionAction
            ' Motor stop and drive reset follow the motor position setter, after which the chain
            ' moves on to the playback actions.
            setMotorPositionAction.NextAction = stopMotorAction
            stopMotorAction.NextAction = resetMotorDriveAction
            resetMotorDriveAction.NextAction = stopPlaybackAction
            stopPlaybackAction.NextAction = runPlaybackAction
            runPlaybackAction.NextAction = readPlaybackLiveSpeedAction
            readPlaybackLiveSpeedAction.NextAction = setPlaybackLiveSpeedAction
            ' Sequence-step actions come last: six reads in one block, then six sets in the same
            ' field order of speed, acceleration, deceleration, the two ramp times and total time.
            setPlaybackLiveSpeedAction.NextAction = readSequenceStepSpeedAction
            readSequenceStepSpeedAction.NextAction = readSequenceStepAccelerationAction
            readSequenceStepAccelerationAction.NextAction = readSequenceStepDecelerationAction
            readSequenceStepDecelerationAction.NextAction = readSequenceStepAccelRampTimeAction
            readSequenceStepAccelRampTimeAction.NextAction = readSequenceStepDecelRampTimeAction
            readSequenceStepDecelRampTimeAction.NextAction = readSequenceStepTotalTimeAction
            readSequenceStepTotalTimeAction.NextAction = setSequenceStepSpeedAction
            setSequenceStepSpeedAction.NextAction = setSequenceStepAccelerationAction
            setSequenceStepAccelerationAction.NextAction = setSequenceStepDecelerationAction
            setSequenceStepDecelerationAction.NextAction = setSequenceStepAccelRampTimeAction
            setSequenceStepAccelRampTimeAction.NextAction = setSequenceStepDecelRampTimeAction
            ' The last link hands anything no earlier action took to a fresh InvalidAction, which
            ' needs no manager; new actions must be inserted before it, and every allocated action
            ' above appears in the chain exactly once, so a new one has to be both allocated and
            ' linked.
            setSequenceStepDecelRampTimeAction.NextAction = setSequenceStepTotalTimeAction

            '...or end with invalid action
            setSequenceStepTotalTimeAction.NextAction = New Actions.InvalidAction
        End Sub

    End Class

End Namespace
