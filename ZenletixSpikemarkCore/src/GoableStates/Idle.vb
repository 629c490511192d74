' Resting state from which loading starts or the goable is deactivated.
Namespace GoableStates
Public Class Idle
	Inherits BaseGoableState

	Public Sub New(goable As IGoable, strategy As Strategies.IGoableStateStrategy)
		MyBase.New(goable, strategy)
	End Sub

	Public Overrides ReadOnly Property IsIdle As Boolean
		Get
			Return True
		End Get
	End Property
	Public Overrides Sub BeginLoad()
		' The state is set to PartiallyLoaded before the strategy loads. Any EndLoad or EndFault
		' raised during Load therefore lands there and moves to Loaded or Faulted.
		Goable.State = New PartiallyLoaded(Goable, _strategy)
		_strategy.Load()
	End Sub

	Public Overrides Sub EndLoad()
		Goable.State = New Loaded(Goable, _strategy)
	End Sub
	Public Overrides Sub BeginDeactivate()
		Goable.State = New Inactive(Goable, _strategy)
	End Sub

	Public Overrides Function StateName() As String
		Return "Idle"
	End Function
End Class
End Namespace
