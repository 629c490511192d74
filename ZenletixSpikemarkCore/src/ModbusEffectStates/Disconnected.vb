' Modbus effect state while the network is down. NetworkConnected moves it to Idle, and the base
' SetInactive and ModbusError transitions still apply.
Namespace ModbusEffectStates
Public Class Disconnected
    Inherits ModbusEffectState

    Sub New(mfx As ModbusEffect)
        MyBase.New(mfx)
    End Sub

    Public Overrides Sub NetworkConnected()
        SetEffectState(StateEnum.Idle)
    End Sub
    Public Overrides ReadOnly Property StateName As String
        Get
            Return "Disconnected"
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return "Disconnected"
    End Function

End Class
End Namespace
