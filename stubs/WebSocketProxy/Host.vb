' Stands in for WebSocketProxy.Host of the WebSocketProxy library: one address and port that the
' relay listens on or relays to.
Imports System.Net

Namespace WebSocketProxy
    ''' <summary>
    ''' An IP address and a TCP port.
    ''' </summary>
    Public Class Host

        Public Property IpAddress As IPAddress

        Public Property Port As Integer

    End Class
End Namespace
