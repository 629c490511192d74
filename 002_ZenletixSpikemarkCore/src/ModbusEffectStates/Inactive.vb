Namespace ModbusEffectStates
''' <summary>
''' Only network loss, a Modbus error or SetInactive moves out of this state.
''' </summary>
Public Class Inactive
    Inherits ModbusEffectState
    Sub New(mfx As ModbusEffect)
        MyBase.New(mfx)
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
