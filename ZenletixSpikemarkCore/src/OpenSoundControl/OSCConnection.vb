' Provides a UDP show-control connection for OSC traffic, with default remote endpoint values and
' a ToString that reports the remote address or "No address".
Namespace OpenSoundControl

    Public Class OSCConnection
        Inherits UDPShowControl.UDPShowControlConnection

        Public Sub New(Optional ip As String = "192.168.10.200", Optional port As Integer = 53000)
            MyBase.New(ip, port)
        End Sub

        Public Overrides Function ToString() As String
            Dim addrString As String = If(Me.RemoteAddress Is Nothing, "No address", Me.RemoteAddress.ToString())
            Return "OSC Connection: " & addrString
        End Function
    End Class
End Namespace
