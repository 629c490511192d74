''' <summary>
''' Called by a connection in synchronous mode (see IConnection.SetSyncDelegate) to get the message
''' it should send next. Nothing or an empty string means the message is not ready yet and the
''' connection keeps waiting.
''' </summary>
''' <param name="connection">The connection asking for its message.</param>
Public Delegate Function ConnectionSynchronizedMessageGetter(ByVal connection As IConnection) As String
