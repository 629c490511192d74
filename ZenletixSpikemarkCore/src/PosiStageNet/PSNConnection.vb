Namespace PosiStageNet
    ''' <summary>
    ''' A UDP connection to PosiStageNet receivers; the protocol's own group is 236.10.10.10, port
    ''' 56565.
    ''' </summary>
    Public Class PSNConnection
        Inherits UDPShowControl.UDPShowControlConnection

        Public Sub New(ip As String, port As Integer)
            MyBase.New(ip, port)
        End Sub
    End Class
End Namespace
