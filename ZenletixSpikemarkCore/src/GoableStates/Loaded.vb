' State of a goable whose loading has finished. From here it can run, unload, reload, fault or
' deactivate.
Namespace GoableStates
Public Class Loaded
	Inherits BaseGoableState

	Public Sub New(goable As IGoable, strategy As Strategies.IGoableStateStrategy)
		MyBase.New(goable, strategy)
	End Sub

	Public Overrides ReadOnly Property IsLoaded As Boolean
		Get
			Return True
		End Get
	End Property

	Public Overrides Sub BeginLoad()
		Goable.State = New Idle(Goable, _strategy)
		Goable.State.BeginLoad()
	End Sub
	Public Overrides Sub BeginUnload()
		_strategy.Unload()
	End Sub
	Public Overrides Sub EndUnload()
		Goable.State = New Idle(Goable, _strategy)
	End Sub
	Public Overrides Sub BeginGo()
		' Go only asks the strategy to start. The state stays Loaded until EndGo switches it to
		' Running.
		_strategy.Go()
	End Sub

	Public Overrides Sub EndGo()
		Goable.State = New Running(Goable, _strategy)
	End Sub

	Public Overrides Sub EndFault()
		Goable.State = New Faulted(Goable, _strategy)
	End Sub

	Public Overrides Sub BeginDeactivate()
		' Deactivation unloads through the strategy and moves straight to Inactive without waiting
		' for EndUnload.
		_strategy.Unload()
		Goable.State = New Inactive(Goable, _strategy)
	End Sub

	Public Overrides Function StateName() As String
		Return "Loaded"
	End Function
End Class
End Namespace
