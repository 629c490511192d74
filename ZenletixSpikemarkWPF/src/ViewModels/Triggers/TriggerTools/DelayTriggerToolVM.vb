' Toolbox entry labelled "Delay Trigger". Adding it to a sequence step creates a delay trigger on
' the backing step and returns a DelayTriggerVM built with neither a stagehand list nor a playback
' manager. TriggerName raises no PropertyChanged, and DeleteFromCue does nothing.
Imports Zenletix.SpikemarkCore

Namespace ViewModels.Triggers.TriggerTools
Public Class DelayTriggerToolVM
  Inherits BaseViewModel
  Implements IAddableToSequenceStep

  Private _TriggerName As String
  Public Sub New()
    MyBase.New(False)
    TriggerName = "Delay Trigger"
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
    Dim trigger = sequenceStepVM.BackingSequenceStep.AddNewDelayTrigger()
    Return New DelayTriggerVM(trigger, Nothing, Nothing)
  End Function

  Public Function DeleteFromCue(cue As CueVM) As Boolean Implements IAddableToSequenceStep.DeleteFromCue
    'no-op
  End Function
End Class
End Namespace
