' Creates a UDP show control connection for Watchout with the loopback address and the given port
' (3040 by default), then clears its remote address.
Namespace UDPShowControl

    ''' <summary>
    ''' A UDP connection to Watchout
    ''' </summary>
    Public Class WatchoutConnection
        Inherits UDPShowControlConnection

        Public Sub New(Optional port As Integer = 3040)
            MyBase.New("127.0.0.1", port)
            RemoteAddress = Nothing
        End Sub

        Public Overrides Function ToString() As String
            Dim addrString As String

            ' Prints "no address" until RemoteAddress is assigned.
            addrString = If(RemoteAddress Is Nothing, "no address", RemoteAddress.ToString)

            Return "Watchout Connection:" & addrString
        End Function

    End Class

End Namespace
