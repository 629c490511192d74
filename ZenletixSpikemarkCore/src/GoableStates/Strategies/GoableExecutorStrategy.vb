' Strategy for a goable that executes other goables. Load, Unload and Go are passed to each
' executee in turn, in collection order.
Namespace GoableStates.Strategies
Public Class GoableExecutorStrategy
	Inherits BaseStrategy

	Private ReadOnly _goableExecutor As IGoable

	Public Sub New(executor As IGoable)

		_goableExecutor = executor
		_name = $"{_goableExecutor.Name} Strategy"
	End Sub

	Public Overrides Sub Load()
		' If Executees is empty, each call does nothing.
		For Each e In _goableExecutor.Executees
			e.Load()
		Next
	End Sub

	Public Overrides Sub Unload()
		For Each e In _goableExecutor.Executees
			e.Unload()
		Next
	End Sub

	Public Overrides Sub Go()
		For Each e In _goableExecutor.Executees
			e.Go()
		Next
	End Sub

End Class
End Namespace
