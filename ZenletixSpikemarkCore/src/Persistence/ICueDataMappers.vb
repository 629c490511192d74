' Mappers that read cue-related show data from XML: cue links, cues, old cues, playbacks, presets,
' sequences, sequence steps and triggers. Composite mappers expose child mappers as settable
' properties. The step mapper and the trigger mapper each hold a property typed as the other, a
' cycle that settable properties allow to be wired after both objects exist.
Namespace Persistence
    ''' <summary>
    ''' Holds one ICueLinkDataMapper for each link kind (completion, position, time and input),
    ''' matching the four CueLinkType values, and returns the common BaseCueLink type.
    ''' </summary>
    Public Interface IBaseCueLinkDataMapper
        Inherits IDataMapper

        Property Show As Show
        Property CompletionLinkDataMapper As ICueLinkDataMapper
        Property PositionLinkDataMapper As ICueLinkDataMapper
        Property TimeLinkDataMapper As ICueLinkDataMapper
        Property InputLinkDataMapper As ICueLinkDataMapper

        Function Load(e As XElement) As V2.Models.CueLinks.BaseCueLink

    End Interface

    ''' <summary>
    ''' Loads a single kind of cue link; instances fill the four slots of IBaseCueLinkDataMapper.
    ''' </summary>
    Public Interface ICueLinkDataMapper
        Inherits IDataMapper

        Property Show As Show

        Function Load(e As XElement) As V2.Models.CueLinks.BaseCueLink

    End Interface

    ''' <summary>
    ''' Loads a Cue, with a separate trigger mapper for the playback go trigger.
    ''' </summary>
    Public Interface ICue3DataMapper
        Inherits IDataMapper

        Property Show As Show
        Property PlaybackGoTriggerDataMapper As ITriggerDataMapper

        Function Load(e As XElement) As Cue

    End Interface

    ''' <summary>
    ''' Loads the V2 OldCue model, with one mapper per move type: motor, Fx, messenger, OSC, Modbus
    ''' and group.
    ''' </summary>
    Public Interface IOldCueDataMapper
        Inherits IDataMapper

        Property MotorMoveMapper As IMotorMoveDataMapper
        Property FxMoveMpaper As IFxMoveDataMapper
        Property MesgMoveMapper As IMessengerMoveDataMapper
        Property OSCMoveMapper As IOSCMovementDataMapper
        Property ModbusMoveMapper As IModbusMovementDataMapper
        Property GroupMoveMapper As IGroupMoveDataMapper
        Property Show As Show

        Function Load(e As XElement) As V2.Models.OldCue

    End Interface

    Public Interface IPlaybackDataMapper
        Inherits IDataMapper

        Property Show As Show

        Function Load(e As XElement) As Playback

    End Interface

    Public Interface IPresetDataMapper
        Inherits IDataMapper

        Property Show As Show

        Function Load(e As XElement) As Preset

    End Interface

    ''' <summary>
    ''' Load takes the IGoable executor alongside the element; delay, position, Fx input and state
    ''' triggers each have their own mapper.
    ''' </summary>
    Public Interface ISequenceDataMapper
        Inherits IDataMapper

        Property Show As Show
        Property SequenceStepDataMapper As ISequenceStepDataMapper
        Property DelayTriggerDataMapper As ITriggerDataMapper
        Property PositionTriggerDataMapper As ITriggerDataMapper
        Property FxInputTriggerDataMapper As ITriggerDataMapper
        Property StateTriggerDataMapper As ITriggerDataMapper

        Function Load(e As XElement, executor As IGoable) As Sequence

    End Interface

    ''' <summary>
    ''' This is the widest mapper. It has a mapper for every move type, including locked group
    ''' moves, for all four trigger kinds, and for motor update, motor method and playback update
    ''' actions.
    ''' </summary>
    Public Interface ISequenceStepDataMapper
        Inherits IDataMapper

        Property Show As Show
        Property MotorMoveDataMapper As IMotorMoveDataMapper
        Property FxMoveDataMapper As IFxMoveDataMapper
        Property MessengerMoveDataMapper As IMessengerMoveDataMapper
        Property OSCMoveDataMapper As IOSCMovementDataMapper
        Property ModbusWriteCoilMoveDataMapper As IModbusMovementDataMapper
        Property GroupMoveDataMapper As IGroupMoveDataMapper
        Property LockedGroupMoveDataMapper As ILockedGroupMoveDataMapper
        Property DelayTriggerDataMapper As ITriggerDataMapper
        Property PositionTriggerDataMapper As ITriggerDataMapper
        Property FxInputTriggerDataMapper As ITriggerDataMapper
        Property StateTriggerDataMapper As ITriggerDataMapper
        Property MotorUpdateActionDataMapper As IMotorUpdateActionDataMapper
        Property MotorMethodActionDataMapper As IMotorMethodActionDataMapper
        Property PlaybackUpdateActionDataMapper As IPlaybackUpdateActionDataMapper

        Function Load(e As XElement, executor As IGoable) As SequenceStep

    End Interface

    ''' <summary>
    ''' Loads a BaseTrigger and holds the step mapper, the reverse of the step mapper's trigger
    ''' properties.
    ''' </summary>
    Public Interface ITriggerDataMapper
        Inherits IDataMapper

        Property Show As Show
        Property SequenceStepDataMapper As ISequenceStepDataMapper

        Function Load(e As XElement, executor As IGoable) As Triggers.BaseTrigger

    End Interface
End Namespace
