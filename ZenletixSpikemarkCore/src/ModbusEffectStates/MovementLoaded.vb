' Modbus effect state with a coil-write cue loaded. BeginRunMovement turns the cue into a
' WriteCoil request and hands it to the Modbus connection. Completion comes later through
' EndRunMovement on the Running state. Loading again goes through Idle, and both unload and
' SoftStop return to Idle.
Namespace ModbusEffectStates
Public Class MovementLoaded
    Inherits ModbusEffectState

    Sub New(mfx As ModbusEffect)
        MyBase.New(mfx)
    End Sub

    Public Overrides Sub LoadMovement(movement As Movements.Movement)
        _modbusEffect.State = _modbusEffect.States(StateEnum.Idle)
        _modbusEffect.State.LoadMovement(movement)
    End Sub

    Public Overrides Sub BeginRunMovement()
        ' The cast comes before the state change. A movement whose Position is not a
        ' ModbusWriteCoilSpike throws here and leaves the state at MovementLoaded.
        Dim SpikeCue As ModbusWriteCoilSpike = CType(_modbusEffect.CurrentMovement.Position, ModbusWriteCoilSpike)
        SetEffectState(StateEnum.Running)

        ' The coil value is True only when the spike's Output is SwitchState.Activated; any other
        ' output writes False.
        Dim request = New ModbusRequest(_modbusEffect.UnitId, ModbusRequest.RequestType.WriteCoil, SpikeCue.Coil, SpikeCue.Output = Stagehand.SwitchState.Activated)
        CType(_modbusEffect.Connection, ConnectionModbus).IssueRequest(request)
    End Sub

    Public Overrides Sub UnLoadMovement(move As Movements.Movement)
        SetEffectState(StateEnum.Idle)
    End Sub

    Public Overrides Sub SoftStop()
        SetEffectState(StateEnum.Idle)
    End Sub

    Public Overrides ReadOnly Property StateName As String
        Get
            Return "MovementLoaded"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return "MovementLoaded"
    End Function

End Class
End Namespace
