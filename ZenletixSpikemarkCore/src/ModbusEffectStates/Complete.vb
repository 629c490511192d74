' Modbus effect state after a coil write has finished. A new LoadMovement goes through Idle, so
' the next cue is stored and loaded in one call. SoftStop returns to Idle, and other events use
' the base defaults.
Namespace ModbusEffectStates
Public Class Complete
    Inherits ModbusEffectState

    Sub New(mfx As ModbusEffect)
        MyBase.New(mfx)
    End Sub

    Public Overrides Sub LoadMovement(move As Movements.Movement)
        SetEffectState(StateEnum.Idle)
        _modbusEffect.State.LoadMovement(move)
    End Sub
    Public Overrides ReadOnly Property StateName As String
        Get
            Return "Complete"
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return "Complete"
    End Function
    Public Overrides Sub SoftStop()
        SetEffectState(StateEnum.Idle)
    End Sub

End Class
End Namespace
