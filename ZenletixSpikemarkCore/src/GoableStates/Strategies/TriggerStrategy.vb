' Lets state transitions drive a trigger. Load and Unload are forwarded directly, while Go calls
' DoTriggerGo.
Imports Zenletix.SpikemarkCore.Triggers

Namespace GoableStates.Strategies
Public Class TriggerStrategy
	Inherits BaseStrategy

	Private ReadOnly _trigger As BaseTrigger

	Public Sub New(trigger As BaseTrigger)

		_trigger = trigger
		_name = $"{trigger.Name} Strategy"
	End Sub

	Public Overrides Sub Load()
		_trigger.Load()

	End Sub

	Public Overrides Sub Unload()
		_trigger.Unload()
	End Sub

	Public Overrides Sub Go()
		_trigger.DoTriggerGo()
	End Sub

End Class
End Namespace
