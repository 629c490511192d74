Imports Zenletix.SpikemarkCore.ModBus
Imports System.Collections.Immutable
Imports System.Net.Sockets
Imports Zenletix.Logging

Namespace Simulation.Connection
Public Class SimConnectionModbus
    Inherits ConnectionModbus

    Public Sub New()
        ' The base class needs an address, but Connect is overridden, so this address is never
        ' contacted.
        MyBase.New("192.168.10.32")
    End Sub

    Public Overrides Sub Connect()
        ' Already connected, no need to reconnect
        NotifyPropertyChanged(NameOf(Status))
    End Sub

    Public Overrides Sub Disconnect()
        ' Cannot disconnect simulated connection
    End Sub

    Public Overrides Property Status As ConnectionState
        Get
            Return ConnectionState.Connected
        End Get
        Protected Set(value As ConnectionState)
            ' Only present to override parent property
        End Set
    End Property

    ''' <summary>
    ''' Every request is answered OK before IssueRequest returns, so the response handler runs
    ''' during this call.
    ''' </summary>
    Public Overrides Sub IssueRequest(modbusReq As ModbusRequest)
        'Simulated response no matter what request is sent
        modbusReq.Response = ModbusRequest.ResponseCode.OK
        OnResponseReceived(modbusReq)
    End Sub
End Class

End Namespace
