' Modbus effect state while a coil write is in progress. Only EndRunMovement moves on, to
' Complete, so loads and soft stops are ignored here.
Namespace ModbusEffectStates
Public Class Running
    Inherits ModbusEffectState

    Sub New(mfx As ModbusEffect)
        MyBase.New(mfx)
    End Sub

    Public Overrides Sub EndRunMovement()
        SetEffectState(StateEnum.Complete)
    End Sub
    Public Overrides ReadOnly Property StateName As String
        Get
            Return "Running"
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return "Running"
    End Function

End Class
End Namespace
