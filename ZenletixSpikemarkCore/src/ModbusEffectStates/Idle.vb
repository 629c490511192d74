' Modbus effect state that is ready for a cue. LoadMovement records the movement as the effect's
' CurrentMovement and moves to MovementLoaded.
Namespace ModbusEffectStates
Public Class Idle
    Inherits ModbusEffectState

    Sub New(mfx As ModbusEffect)
        MyBase.New(mfx)
    End Sub

    Public Overrides Sub LoadMovement(move As Movements.Movement)
        _modbusEffect.CurrentMovement = move
        ' This has the same effect as the base SetEffectState(StateEnum.MovementLoaded), but it
        ' bypasses any override of that method.
        _modbusEffect.State = _modbusEffect.States(StateEnum.MovementLoaded)
    End Sub

    Public Overrides ReadOnly Property StateName As String
        Get
            Return "Idle"
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return "Idle"
    End Function
End Class
End Namespace
