' State set by Idle.BeginLoad while the strategy is still loading. EndLoad promotes it to Loaded
' and EndFault to Faulted, and unloading may begin before loading completes.
Namespace GoableStates
Public Class PartiallyLoaded
	Inherits BaseGoableState

	Public Sub New(goable As IGoable, strategy As Strategies.IGoableStateStrategy)
		MyBase.New(goable, strategy)
	End Sub

	Public Overrides ReadOnly Property IsPartiallyLoaded As Boolean
		Get
			Return True
		End Get
	End Property

	Public Overrides Sub EndLoad()
		Goable.State = New Loaded(Goable, _strategy)
	End Sub

	Public Overrides Sub BeginUnload()
		' The state stays PartiallyLoaded here, and only EndUnload moves it to Idle.
		_strategy.Unload()
	End Sub
	Public Overrides Sub EndUnload()
		Goable.State = New Idle(Goable, _strategy)
	End Sub
	Public Overrides Sub EndFault()
		Goable.State = New Faulted(Goable, _strategy)
	End Sub
	Public Overrides Function StateName() As String
		Return "Partially Loaded"
	End Function
End Class
End Namespace
