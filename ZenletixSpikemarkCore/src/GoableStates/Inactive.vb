' Deactivated state. Apart from the base BeginIdle debug log, every call does nothing except
' BeginActivate, which returns the goable to Idle.
Namespace GoableStates
Public Class Inactive
	Inherits BaseGoableState

	Public Sub New(goable As IGoable, strategy As Strategies.IGoableStateStrategy)
		MyBase.New(goable, strategy)
	End Sub

	Public Overrides ReadOnly Property IsInactive As Boolean
		Get
			Return True
		End Get
	End Property

	Public Overrides Sub BeginActivate()
		Goable.State = New Idle(Goable, _strategy)
	End Sub

	Public Overrides Function StateName() As String
		Return "Inactive"
	End Function

End Class
End Namespace
