Imports System.Net.Sockets
Imports ZENLETIX.Logging

''' <summary>
''' Sends OSC messages (already encoded) over UDP to Address and Port. UDP has no session, so
''' Connect and Disconnect do nothing and Status is Connected from construction; nothing is
''' received.
''' </summary>
Public Class OSCStagehandConnection : Inherits PersistableComponent : Implements IConnection

    Public Const DEFAULT_PORT As Integer = 53000

    Private _address As String
    Private _port As Integer = DEFAULT_PORT
    Private _isAutoReconnect As Boolean
    Private ReadOnly _socket As New UdpClient()

    Public Event ResponseReceived As IConnection.ResponseReceivedEventHandler Implements IConnection.ResponseReceived
    Public Event ConnectionSynchronized As IConnection.ConnectionSynchronizedEventHandler Implements IConnection.ConnectionSynchronized

    Public Sub New(ByVal ip As String)
        _address = ip
    End Sub

    Public ReadOnly Property Status As ConnectionState Implements IConnection.Status
        Get
            Return ConnectionState.Connected
        End Get
    End Property

    Public Property Address As String Implements IConnection.Address
        Get
            Return _address
        End Get
        Set(value As String)
            If value = _address Then Exit Property
            _address = value
            NotifyPropertyChanged("Address")
            IsDirty = True
        End Set
    End Property

    Public Property Port As Integer
        Get
            Return _port
        End Get
        Set(value As Integer)
            If value = _port Then Exit Property
            _port = value
            NotifyPropertyChanged("Port")
            IsDirty = True
        End Set
    End Property

    Public Property IsAutoReconnect As Boolean Implements IConnection.IsAutoReconnect
        Get
            Return _isAutoReconnect
        End Get
        Set(value As Boolean)
            SetAutoReconnect(value)
        End Set
    End Property

    Public Sub SetAutoReconnect(autoReconnect As Boolean) Implements IConnection.SetAutoReconnect
        If autoReconnect = _isAutoReconnect Then Return
        _isAutoReconnect = autoReconnect
        NotifyPropertyChanged("IsAutoReconnect")
    End Sub

    Public Sub SetIP(newIP As String) Implements IConnection.SetIP
        Address = newIP
    End Sub

    Public Sub Connect() Implements IConnection.Connect
    End Sub

    Public Sub Disconnect() Implements IConnection.Disconnect
    End Sub

    ''' <summary>
    ''' Sends the text as ASCII bytes.
    ''' </summary>
    Public Sub IssueRequest(request As String) Implements IConnection.IssueRequest
        IssueBytesRequest(System.Text.Encoding.ASCII.GetBytes(request))
    End Sub

    Public Sub IssueRequestNow(request As String) Implements IConnection.IssueRequestNow
        IssueRequest(request)
    End Sub

    ''' <summary>
    ''' Sends one datagram at once; a failed send is logged and dropped.
    ''' </summary>
    Public Sub IssueBytesRequest(request() As Byte) Implements IConnection.IssueBytesRequest
        Try
            _socket.Send(request, request.Length, Address, Port)
        Catch ex As Exception
            ActivityLog.LogWarn(Me, String.Format("Error sending OSC message to {0}:{1}", Address, Port))
        End Try
    End Sub

    ''' <summary>
    ''' Copies the address, the port (from another OSC connection) and the auto reconnect setting.
    ''' </summary>
    Public Sub CopyFrom(connection As IConnection) Implements IConnection.CopyFrom
        Address = connection.Address
        Dim oscConnection As OSCStagehandConnection = TryCast(connection, OSCStagehandConnection)
        If oscConnection IsNot Nothing Then Port = oscConnection.Port
        IsAutoReconnect = connection.IsAutoReconnect
    End Sub

    ''' <summary>
    ''' Each send completes inside IssueBytesRequest, so nothing is ever pending.
    ''' </summary>
    Public Function IsBusy() As Boolean Implements IConnection.IsBusy
        Return False
    End Function

    ''' <summary>
    ''' Messages go out as they are issued; this connection never raises ConnectionSynchronized.
    ''' </summary>
    Public Sub InitiateMultiConnectionSync() Implements IConnection.InitiateMultiConnectionSync
    End Sub

    Public Sub EndMultiConnectionSync() Implements IConnection.EndMultiConnectionSync
    End Sub

    Public Sub SetSyncDelegate(getMsg As ConnectionSynchronizedMessageGetter) Implements IConnection.SetSyncDelegate
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("OSC: {0}:{1}", Address, Port)
    End Function
End Class
