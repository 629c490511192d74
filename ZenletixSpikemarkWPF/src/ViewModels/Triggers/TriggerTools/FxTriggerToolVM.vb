' Toolbox entry labelled "FX Input Trigger". Adding it to a sequence step creates an FX input
' trigger on the backing step with a Nothing argument. It returns an FxInputTriggerVM over the
' step's stagehand list, without a playback manager. DeleteFromCue does nothing.
Imports Zenletix.SpikemarkCore

Namespace ViewModels.Triggers.TriggerTools
Public Class FxTriggerToolVM
  Inherits BaseViewModel
  Implements IAddableToSequenceStep

  Private _TriggerName As String
  Public Sub New()
    MyBase.New(False)
    TriggerName = "FX Input Trigger"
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
    Dim trigger = sequenceStepVM.BackingSequenceStep.AddNewFxInputTrigger(Nothing)
    Return New FxInputTriggerVM(trigger, sequenceStepVM.StagehandVMSource, Nothing)
  End Function

  Public Function DeleteFromCue(cue As CueVM) As Boolean Implements IAddableToSequenceStep.DeleteFromCue
    'no-op
  End Function

End Class
End Namespace
