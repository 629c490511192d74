' Holds what a trigger executes. Its constructor declares sequence steps and other triggers as the
' accepted types.
Namespace GoableCollections
Public Class TriggerExecuteeCollection
	Inherits GoableCollection

	Public Sub New()
		MyBase.New(New System.Type() {GetType(SequenceStep), GetType(Zenletix.SpikemarkCore.Triggers.BaseTrigger)})
	End Sub

	Public Sub AddSequenceStep(sequenceStep As SequenceStep)
		Add(sequenceStep)
	End Sub
End Class
End Namespace
