Namespace ModbusEffectStates
''' <summary>
''' Network loss, a Modbus error or SetActive moves out of this state.
''' </summary>
Public Class Inactive
    Inherits ModbusEffectState
    Sub New(mfx As ModbusEffect)
        MyBase.New(mfx)
    End Sub

    ''' <summary>
    ''' Returns to Idle if the connection is up, and to Disconnected otherwise.
    ''' </summary>
    Public Overrides Sub SetActive()
        If _modbusEffect.Connection.Status = ConnectionState.Connected Then
            SetEffectState(StateEnum.Idle)
        Else
            SetEffectState(StateEnum.Disconnected)
        End If
    End Sub

    Public Overrides ReadOnly Property StateName As String
        Get
            Return "Inactive"
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return "Inactive"
    End Function
End Class
End Namespace
