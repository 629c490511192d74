' State for a goable whose loading or run has faulted. It can be reloaded through Idle, reset to
' Idle, or deactivated.
Namespace GoableStates
Public Class Faulted
	Inherits BaseGoableState

	Public Sub New(goable As IGoable, strategy As Strategies.IGoableStateStrategy)
		MyBase.New(goable, strategy)
	End Sub

	Public Overrides ReadOnly Property IsFaulted As Boolean
		Get
			Return True
		End Get
	End Property

	Public Overrides Sub BeginLoad()
		Goable.State = New Idle(Goable, _strategy)
		Goable.State.BeginLoad()
	End Sub
	Public Overrides Sub EndUnload()
		Goable.State = New Idle(Goable, _strategy)
	End Sub
	Public Overrides Sub EndIdle()
		Goable.State = New Idle(Goable, _strategy)
	End Sub
	Public Overrides Sub BeginDeactivate()
		' The goable is soft-stopped before it becomes Inactive, because Inactive has no stop
		' handling and only responds to BeginActivate.
		Goable.SoftStop()
		Goable.State = New Inactive(Goable, _strategy)
	End Sub

	Public Overrides Function StateName() As String
		Return "Faulted"
	End Function
End Class
End Namespace
