''' <summary>
''' The interface for communication to a SpikesII board, either
''' serial or network (or simulator...)
''' </summary>
Public Interface IConnection
    Inherits ComponentModel.INotifyPropertyChanged
    Inherits IPersistable


    ''' <summary>
    ''' Because IPersistable is inherited, a connection also carries IsDirty and raises
    ''' IsDirtyChanged.
    ''' </summary>
    Event ResponseReceived(ByVal sender As Object, response As String)
    Event ConnectionSynchronized(sender As Object)

    Property Address As String
    Property IsAutoReconnect As Boolean
    ReadOnly Property Status As ConnectionState

    ''' <summary>
    ''' For connections that must be synchronous, we use InitiateMultiConnectionSync()/EndMultiConnectionSync() and this delegate.
    ''' </summary>
    ''' <param name="getMsg">A function which, when called, inserts the appropriate message in the queue and returns it</param>
    ''' <remarks>It would probably be called by a MultiExecutor.</remarks>
    Sub SetSyncDelegate(getMsg As ConnectionSynchronizedMessageGetter)

    Sub Disconnect()
    Sub Connect()
    Sub IssueRequest(request As String)
    Sub IssueRequestNow(request As String)
    Sub IssueBytesRequest(request() As Byte)

    Sub CopyFrom(connection As IConnection)

    Function IsBusy() As Boolean

    Sub SetIP(newIP As String)
    Sub SetAutoReconnect(autoReconnect As Boolean)

    ''' <summary>
    ''' These two bracket the synchronous mode described at SetSyncDelegate, so each Initiate
    ''' call expects a matching End call.
    ''' </summary>
    Sub InitiateMultiConnectionSync()
    Sub EndMultiConnectionSync()
End Interface
