' Toolbox entry labelled "Completion Trigger". Adding it to a sequence step asks the backing step
' for a new state trigger, passing the step itself, and returns a StateTriggerVM that shares the
' step's stagehand list but has no playback manager. DeleteFromCue does nothing.
Imports Zenletix.SpikemarkCore

Namespace ViewModels.Triggers.TriggerTools
Public Class CompletionTriggerToolVM
  Inherits BaseViewModel
  Implements IAddableToSequenceStep
  Private _TriggerName As String
  Public Sub New()
    MyBase.New(False)
    TriggerName = "Completion Trigger"
  End Sub
  Public Property TriggerName As String
    Get
      Return _TriggerName
    End Get
    Set(value As String)
      _TriggerName = value
    End Set
  End Property

  Public Function AddToSequenceStep(sequenceStepVM As SequenceStepVM) As IAddableToSequenceStep Implements IAddableToSequenceStep.AddToSequenceStep
    Dim trigger = sequenceStepVM.BackingSequenceStep.AddNewStateTrigger(sequenceStepVM.BackingSequenceStep)
    Return New StateTriggerVM(trigger, sequenceStepVM.StagehandVMSource, Nothing)
  End Function

  Public Function DeleteFromCue(cue As CueVM) As Boolean Implements IAddableToSequenceStep.DeleteFromCue
    'no-op
  End Function

End Class
End Namespace
