''' <summary>
''' Connection functionality for a motor group. The group has no device of its own, so its
''' connection stands for those of its motors: Connect and Disconnect go to each motor, and the
''' status is Connected only while all active motors are. Address and IsAutoReconnect are only
''' held for the group's settings; the group never dials an address and the other members do
''' nothing.
''' </summary>
Public Class GroupConnection : Inherits PersistableComponent : Implements IConnection

    Private ReadOnly _group As MotorGroup
    Private _address As String = String.Empty
    Private _isAutoReconnect As Boolean
    Private _lastStatus As ConnectionState = ConnectionState.Disconnected

    Public Event ResponseReceived As IConnection.ResponseReceivedEventHandler Implements IConnection.ResponseReceived
    Public Event ConnectionSynchronized As IConnection.ConnectionSynchronizedEventHandler Implements IConnection.ConnectionSynchronized

    Public Sub New(ByVal group As MotorGroup)
        _group = group
    End Sub

    Public Property Address As String Implements IConnection.Address
        Get
            Return _address
        End Get
        Set(ByVal value As String)
            If value <> _address Then
                _address = value
                NotifyPropertyChanged("Address")
                IsDirty = True
            End If
        End Set
    End Property

    Public Property IsAutoReconnect As Boolean Implements IConnection.IsAutoReconnect
        Get
            Return _isAutoReconnect
        End Get
        Set(ByVal value As Boolean)
            If value <> _isAutoReconnect Then
                _isAutoReconnect = value
                NotifyPropertyChanged("IsAutoReconnect")
                IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Connected while the group has active motors and all of them are connected.
    ''' </summary>
    Public ReadOnly Property Status As ConnectionState Implements IConnection.Status
        Get
            Dim motors As List(Of Motor) = _group.ActiveMotors
            If motors.Count > 0 AndAlso motors.All(Function(m) m.Connection.Status = ConnectionState.Connected) Then
                Return ConnectionState.Connected
            End If
            Return ConnectionState.Disconnected
        End Get
    End Property

    ''' <summary>
    ''' Called by the group whenever its motors or their connections change; raises
    ''' PropertyChanged "Status" when the status is not the one last told.
    ''' </summary>
    Friend Sub FollowMotors()
        Dim current As ConnectionState = Status
        If current <> _lastStatus Then
            _lastStatus = current
            NotifyPropertyChanged("Status")
        End If
    End Sub

    Public Sub Connect() Implements IConnection.Connect
        For Each mtr As Motor In _group.Motors.ToList()
            mtr.Connection.Connect()
        Next
    End Sub

    Public Sub Disconnect() Implements IConnection.Disconnect
        For Each mtr As Motor In _group.Motors.ToList()
            mtr.Connection.Disconnect()
        Next
    End Sub

    Public Sub SetSyncDelegate(ByVal getMsg As ConnectionSynchronizedMessageGetter) Implements IConnection.SetSyncDelegate
    End Sub

    Public Sub IssueRequest(ByVal request As String) Implements IConnection.IssueRequest
    End Sub

    Public Sub IssueRequestNow(ByVal request As String) Implements IConnection.IssueRequestNow
    End Sub

    Public Sub IssueBytesRequest(ByVal request() As Byte) Implements IConnection.IssueBytesRequest
    End Sub

    Public Sub CopyFrom(ByVal connection As IConnection) Implements IConnection.CopyFrom
    End Sub

    Public Function IsBusy() As Boolean Implements IConnection.IsBusy
        Return False
    End Function

    Public Sub SetIP(ByVal newIP As String) Implements IConnection.SetIP
    End Sub

    Public Sub SetAutoReconnect(ByVal autoReconnect As Boolean) Implements IConnection.SetAutoReconnect
    End Sub

    Public Sub InitiateMultiConnectionSync() Implements IConnection.InitiateMultiConnectionSync
    End Sub

    Public Sub EndMultiConnectionSync() Implements IConnection.EndMultiConnectionSync
    End Sub

End Class
