' Stands in for WebSocketProxy.TcpProxyConfiguration of the WebSocketProxy library: where the
' relay listens, where it sends HTTP and websocket connections, and who may connect.
Namespace WebSocketProxy
    ''' <summary>
    ''' The settings a TcpProxyServer is built with.
    ''' </summary>
    Public Class TcpProxyConfiguration

        ''' <summary>
        ''' The one address and port the relay listens on.
        ''' </summary>
        Public Property PublicHost As Host

        ''' <summary>
        ''' Where every connection goes that does not ask for a websocket upgrade.
        ''' </summary>
        Public Property HttpHost As Host

        ''' <summary>
        ''' Where connections go whose first request carries "Upgrade: websocket".
        ''' </summary>
        Public Property WebSocketHost As Host

        ''' <summary>
        ''' The client addresses (dotted text) let through while EnableWhiteList is set.
        ''' </summary>
        Public Property WhiteList As List(Of String)

        ''' <summary>
        ''' When set, a connection from an address not in WhiteList is closed at once.
        ''' </summary>
        Public Property EnableWhiteList As Boolean

    End Class
End Namespace
