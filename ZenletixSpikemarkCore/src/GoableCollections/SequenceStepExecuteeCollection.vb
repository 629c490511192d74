' Holds the items a sequence step executes. Its constructor gives the base collection five
' accepted types: movements, triggers, and three kinds of action. The typed Add helpers only
' forward to the base Add.
Namespace GoableCollections
Public Class SequenceStepExecuteeCollection
	Inherits GoableCollection

	Public Sub New()
		' To let a step hold a new kind of executee, add its type to this array.
		MyBase.New(New System.Type() {GetType(Zenletix.SpikemarkCore.Movements.Movement), GetType(Zenletix.SpikemarkCore.Triggers.BaseTrigger), GetType(Zenletix.SpikemarkCore.SpikemarkActions.MotorUpdateAction),
				   GetType(Zenletix.SpikemarkCore.SpikemarkActions.PlaybackUpdateAction), GetType(Zenletix.SpikemarkCore.SpikemarkActions.MotorMethodAction)})
	End Sub

	Public Sub AddMovement(movement As Zenletix.SpikemarkCore.Movements.Movement)
		Add(movement)
	End Sub
	Public Sub AddTrigger(trigger As Zenletix.SpikemarkCore.Triggers.BaseTrigger)
		Add(trigger)
	End Sub
	Public Sub AddMotorUpdateAction(action As Zenletix.SpikemarkCore.SpikemarkActions.MotorUpdateAction)
		Add(action)
	End Sub
	Public Sub AddPlaybackUpdateAction(action As Zenletix.SpikemarkCore.SpikemarkActions.PlaybackUpdateAction)
		Add(action)
	End Sub

End Class
End Namespace
