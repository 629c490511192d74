' A persistable, observable connection to a server address. ConnectAsync takes a delegate that
' maps a request string to a response string.
Namespace ShowstopperNet
    Public Interface IServerConnection
        Inherits IPersistable, System.ComponentModel.INotifyPropertyChanged

        Property Address As String
        ReadOnly Property Port As Integer
        ReadOnly Property Status As ConnectionState

        Delegate Function RequestHandlerDelegate(ByVal request As String) As String

        Sub ConnectAsync(requestHandler As RequestHandlerDelegate)
        Sub Disconnect()
    End Interface
End Namespace
