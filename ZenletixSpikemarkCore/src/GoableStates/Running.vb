' State entered when EndGo is called on Loaded. As the run ends, the goable leaves it for
' Complete, Faulted or Idle.
Namespace GoableStates
Public Class Running
	Inherits BaseGoableState

	Public Sub New(goable As IGoable, strategy As Strategies.IGoableStateStrategy)
		MyBase.New(goable, strategy)
	End Sub

	Public Overrides ReadOnly Property IsRunning As Boolean
		Get
			Return True
		End Get
	End Property

	Public Overrides Sub EndComplete()
		Goable.State = New Complete(Goable, _strategy)
	End Sub

	Public Overrides Sub EndFault()
		Goable.State = New Faulted(Goable, _strategy)
	End Sub

	''' <summary>
	''' EndIdle returns to Idle directly and skips Complete.
	''' </summary>
	Public Overrides Sub EndIdle()
		Goable.State = New Idle(Goable, _strategy)
	End Sub
	Public Overrides Function StateName() As String
		Return "Running"
	End Function

End Class
End Namespace
