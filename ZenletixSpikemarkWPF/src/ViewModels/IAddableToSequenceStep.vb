' Lets an item join a sequence step and be removed from a cue.
Namespace ViewModels

    Public Interface IAddableToSequenceStep

        Function AddToSequenceStep(sequenceStepVM As SequenceStepVM) As IAddableToSequenceStep
        Function DeleteFromCue(cue As CueVM) As Boolean

    End Interface


End Namespace
