' Modbus effect state after a Modbus error. Loading a new movement moves to Idle and forwards the
' load there. Network loss and SetInactive still apply through the base class.
Namespace ModbusEffectStates
Public Class Faulted
    Inherits ModbusEffectState
    Sub New(mfx As ModbusEffect)
        MyBase.New(mfx)
    End Sub
    Public Overrides ReadOnly Property StateName As String
        Get
            Return "Faulted"
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return "Faulted"
    End Function

    Public Overrides Sub LoadMovement(move As Movements.Movement)
        SetEffectState(StateEnum.Idle)
        _modbusEffect.State.LoadMovement(move)
    End Sub

End Class
End Namespace
