' State a goable reaches when a run finishes, and it reports IsComplete. Ending idle, load, unload
' or fault handling returns the goable to Idle.
Namespace GoableStates
Public Class Complete
	Inherits BaseGoableState

	Public Sub New(goable As IGoable, strategy As Strategies.IGoableStateStrategy)
		MyBase.New(goable, strategy)
	End Sub

	Public Overrides ReadOnly Property IsComplete As Boolean
		Get
			Return True
		End Get
	End Property

	Public Overrides Sub EndIdle()
		Goable.State = New Idle(Goable,_strategy)
	End Sub
	Public Overrides Sub BeginLoad()
		' Reloading first resets to Idle, so that Idle's BeginLoad moves to PartiallyLoaded and
		' calls the strategy's Load.
		Goable.State = New Idle(Goable, _strategy)
		Goable.State.BeginLoad()
	End Sub
	Public Overrides Sub EndLoad()
		Goable.State = New Idle(Goable, _strategy)
	End Sub
	Public Overrides Sub EndUnload()
		Goable.State = New Idle(Goable, _strategy)
	End Sub
	Public Overrides Sub EndFault()
		Goable.State = New Idle(Goable, _strategy)
	End Sub

	Public Overrides Function StateName() As String
		Return "Complete"
	End Function
End Class
End Namespace
