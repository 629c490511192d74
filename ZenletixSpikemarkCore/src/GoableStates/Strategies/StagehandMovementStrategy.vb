' Drives a movement through the stagehand read from it at construction. Load, Unload and Go map to
' the stagehand's load, unload and run calls for that movement.
Namespace GoableStates.Strategies
Public Class StagehandMovementStrategy
	Inherits BaseStrategy

	Private ReadOnly _move As Movements.Movement
	Private ReadOnly _stagehand As Stagehand

	Public Sub New(motorMove As Movements.Movement)

		_move = motorMove
		_stagehand = motorMove.Stagehand
		_name = $"{_stagehand.Name} Strategy"
	End Sub

	Public Overrides Sub Load()
		_stagehand.LoadMovement(_move)
	End Sub

	Public Overrides Sub Unload()
		_stagehand.UnloadMovement(_move)
	End Sub

	Public Overrides Sub Go()
		_stagehand.RunMovement(_move)
	End Sub

End Class
End Namespace
