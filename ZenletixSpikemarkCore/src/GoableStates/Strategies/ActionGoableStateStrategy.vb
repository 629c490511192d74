' Adapts a spikemark action to the state strategy interface. Load, Unload and Go are forwarded to
' the action, and the strategy is named after it.
Imports Zenletix.SpikemarkCore.SpikemarkActions

Namespace GoableStates.Strategies
Public Class ActionGoableStateStrategy
	Inherits BaseStrategy

	Private ReadOnly _action As BaseSpikemarkAction(Of Object)

	Public Sub New(action As BaseSpikemarkAction(Of Object))

		_action = action
		_name = $"{action.Name} Strategy"
	End Sub

	Public Overrides Sub Load()
		_action.Load()

	End Sub

	Public Overrides Sub Unload()
		_action.Unload()
	End Sub

	Public Overrides Sub Go()
		_action.Go()
	End Sub
End Class
End Namespace
