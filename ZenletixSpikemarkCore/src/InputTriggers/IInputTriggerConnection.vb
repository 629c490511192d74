' Listens on a configurable port, raising received OSC bytes with the sender IP and reporting when
' the port is in use.
Namespace InputTriggers
    Public Interface IInputTriggerConnection

        Event OSCMessageReceived(ByVal msg() As Byte, ByVal senderIp As String)
        Event PortInUse()

        Property Port() As Integer

        Property IsConnected() As Boolean

        Sub Connect()

        Sub Disconnect()

    End Interface
End Namespace
