' Base of the Modbus effect state machine. Each state keeps its ModbusEffect and changes state by
' setting State to the entry in States for a StateEnum value. Handlers do nothing by default,
' except three that apply from any state that does not override them: NetworkClosed goes to
' Disconnected, ModbusError goes to Faulted and SetInactive goes to Inactive.
Namespace ModbusEffectStates
Public MustInherit Class ModbusEffectState
    Protected _modbusEffect As ModbusEffect
    Public Sub New(mfx As ModbusEffect)
        _modbusEffect = mfx
    End Sub

    Public Overridable Sub NetworkClosed()
        SetEffectState(StateEnum.Disconnected)
    End Sub
    Public Overridable Sub NetworkConnected()
    End Sub
    Public Overridable Sub LoadMovement(move As movements.Movement)
    End Sub
    Public Overridable Sub UnLoadMovement(move As movements.Movement)
    End Sub
    Public Overridable Sub BeginRunMovement()
    End Sub
    Public Overridable Sub EndRunMovement()
    End Sub
    Public Overridable Sub ModbusError()
        SetEffectState(StateEnum.Faulted)
    End Sub
    Public Overridable Sub SetInactive()
        SetEffectState(StateEnum.Inactive)
    End Sub
    Public Overridable Sub SetActive()
    End Sub
    Public Overridable Sub SoftStop()

    End Sub
    ''' <summary>
    ''' States must hold an entry for each StateEnum value requested here.
    ''' </summary>
    Protected Overridable Sub SetEffectState(newState As StateEnum)
        _modbusEffect.State = _modbusEffect.States(newState)
    End Sub
    Public MustOverride ReadOnly Property StateName As String
    Public Enum StateEnum
        Disconnected
        Idle
        Complete
        MovementLoaded
        Running
        Faulted
        Inactive
    End Enum
End Class
End Namespace
