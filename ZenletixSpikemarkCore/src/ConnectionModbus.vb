' Drives Modbus TCP coil writes over one TcpClient. Connect starts an asynchronous connect, and
' ConnectFinished then creates the request queue and cancellation source, starts a background
' thread running ProcessCommands, and only after that sets Status to Connected. Callers queue
' ModbusRequest objects with IssueRequest(ModbusRequest), and the worker writes each one as a
' single coil and reports the outcome through the ModbusResponse event. Disconnect and the worker
' share _socket and _cancelPumpMessages so that a failure on either side closes the socket once.
' Address, port, timeout and auto-reconnect are persisted settings that log, notify and mark the
' component dirty when changed.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Collections.Concurrent
Imports NModbus
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore.Auth.Aspects
Public Class ConnectionModbus
    Inherits PersistableComponent
    Implements IConnection

    Public Event ResponseReceived As IConnection.ResponseReceivedEventHandler Implements IConnection.ResponseReceived
    Public Event ConnectionSynchronized As IConnection.ConnectionSynchronizedEventHandler Implements IConnection.ConnectionSynchronized

    Public Event ModbusResponse(sender As Object, response As ModbusRequest)


    Private _state As ConnectionState = ConnectionState.Disconnected
    Private _socket As TcpClient
    ''' <summary>
    ''' Pending coil writes, consumed by the ProcessCommands thread; a new queue is created on each
    ''' successful connect, so it is Nothing until the first one completes.
    ''' </summary>
    Private _commands As BlockingCollection(Of ModbusRequest)

    ''' <summary>
    ''' Cancels the worker's blocking Take; its cancelled state also tells the worker that the
    ''' shutdown came from Disconnect.
    ''' </summary>
    Private _cancelPumpMessages As CancellationTokenSource
    Private _address As String
    ''' <summary>
    ''' Copied into the transport's read and write timeouts when the worker thread starts, so a
    ''' change takes effect on the next connection.
    ''' </summary>
    Private _timeoutMS As Integer = 2000
    Private _autoReconnect As Boolean = False
    Private _port As Integer = 502

    Public Sub New(Optional ip As String = "192.168.10.32")
        _address = ip
    End Sub

    Public Property TimeoutMS As Integer
        Get
            Return _timeoutMS
        End Get
        <AuthorizationAspect(PermissionName:="Modbus Timeout")>
        Set(value As Integer)
            SetTimeout(value)
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other setters, this logs, notifies and marks dirty even when the value is
    ''' unchanged.
    ''' </summary>
    Public Sub SetTimeout(timeout As Integer)
        ActivityLog.LogInfo(Me,
                            $"Changing timeout from {_timeoutMS} to {timeout}")
        _timeoutMS = timeout
        NotifyPropertyChanged("TimeoutMS")
        IsDirty = True
    End Sub

    Public Property IsAutoReconnect As Boolean Implements IConnection.IsAutoReconnect
        Get
            Return _autoReconnect
        End Get
        <AuthorizationAspect(PermissionName:="Auto Reconnect")>
        Set(value As Boolean)
            SetAutoReconnect(value)
        End Set
    End Property

    Public Sub SetAutoReconnect(autoReconnect As Boolean) Implements IConnection.SetAutoReconnect
        If _autoReconnect <> autoReconnect Then
            _autoReconnect = autoReconnect
            ActivityLog.LogTrace(Me,
                                 $"Is auto reconnect {autoReconnect}")
            NotifyPropertyChanged("IsAutoReconnect")
            IsDirty = True

        End If
    End Sub

    Public Overridable Property Status As ConnectionState Implements IConnection.Status
        Get
            Return _state
        End Get
        Protected Set(value As ConnectionState)
            ' PropertyChanged is raised only on a real change; ConnectionPoller starts or stops
            ' polling when it sees "Status" change.
            If Not Equals(value, _state) Then
                _state = value
                NotifyPropertyChanged("Status")
            End If
        End Set
    End Property

    Public Property Port As Integer
        Get
            Return _port
        End Get
        <AuthorizationAspect(PermissionName:="Port Number")>
        Set(value As Integer)
            SetPort(value)
        End Set
    End Property

    Public Sub SetPort(prt As Integer)
        If prt <> _port Then
            ActivityLog.LogInfo(Me,
                                $"Changing port from {_port} to {prt}")
            _port = prt
            NotifyPropertyChanged("Port")
            IsDirty = True
        End If

    End Sub

    Public Property Address As String Implements IConnection.Address
        Get
            Return _address
        End Get
        <AuthorizationAspect(PermissionName:="IP Address")>
        Set(value As String)
            SetIP(value)
        End Set
    End Property

    Public Sub SetIP(ip As String) Implements IConnection.SetIP
        If ip <> _address Then
            ' Parsed only to validate: an invalid string throws before anything is logged or
            ' stored, and the parsed value is discarded.
            IPAddress.Parse(ip)
            ActivityLog.LogInfo(Me,
                                $"Changing ip address from {_address} to {ip}")

            _address = ip
            NotifyPropertyChanged("Address")
            IsDirty = True
        End If
    End Sub

    Public Overridable Sub Disconnect() Implements IConnection.Disconnect
        ' Atomically takes the socket, so concurrent calls from the worker thread and a caller
        ' close it at most once; later callers find Nothing.
        Dim sock As TcpClient = Interlocked.Exchange(_socket, Nothing)
        If sock IsNot Nothing Then
            Try
                ' Cancelling before closing lets ProcessCommands see the stop as requested and
                ' exit without calling Disconnect again; an already disposed source is ignored.
                If _cancelPumpMessages IsNot Nothing Then
                    _cancelPumpMessages.Cancel()
                End If
            Catch ex As ObjectDisposedException
            End Try

            sock.Close()
        End If
        ' Set even when no socket was held, so a failed connect still reports Disconnected.
        Status = ConnectionState.Disconnected
    End Sub

    Public Overridable Sub Connect() Implements IConnection.Connect
        ' Returns when already connected or while an attempt is still Connecting.
        If _socket IsNot Nothing And (Status = ConnectionState.Connected Or Status = ConnectionState.Connecting) Then Exit Sub
        ' Parse throws on a malformed Address before a new client is created or Status changes.
        Dim ip = IPAddress.Parse(Me.Address)
        _socket = New TcpClient()
        Status = ConnectionState.Connecting
        Try
            ' The client is passed as the async state so ConnectFinished completes the same
            ' instance; if BeginConnect throws synchronously, the attempt is undone and the
            ' exception rethrown.
            _socket.BeginConnect(ip, Me.Port, AddressOf ConnectFinished, _socket)
        Catch
            Disconnect()
            Throw
        End Try
    End Sub

    Private Sub ConnectFinished(ar As IAsyncResult)
        Try
            _socket = CType(ar.AsyncState, TcpClient)
            _socket.EndConnect(ar)
            ' Queue and cancellation source must exist before the thread starts, because
            ' ProcessCommands reads both at startup.
            _commands = New BlockingCollection(Of ModbusRequest)(New ConcurrentQueue(Of ModbusRequest))
            _cancelPumpMessages = New CancellationTokenSource()
            Dim t As New Thread(New ThreadStart(AddressOf ProcessCommands))
            t.Start()
            ' Connected is set last, after the worker runs, so listeners reacting to it can queue
            ' requests immediately.
            Status = ConnectionState.Connected
        Catch ex As SocketException
            ' Connect failures on this callback thread reset the socket and status to Disconnected
            ' without rethrowing.
            Disconnect()
        Catch ex As InvalidOperationException
            Disconnect()
        Catch ex As NullReferenceException
            Disconnect()
        End Try
    End Sub

    Public Sub IssueRequest(request As String) Implements IConnection.IssueRequest
        Throw New NotImplementedException
    End Sub

    Public Sub IssueRequestNow(request As String) Implements IConnection.IssueRequestNow
        Throw New NotImplementedException()
    End Sub

    Public Sub IssueBytesRequest(request() As Byte) Implements IConnection.IssueBytesRequest
        Throw New NotImplementedException
    End Sub

    Public Overridable Sub IssueRequest(modbusReq As ModbusRequest)
        ' Only queues the request; the result arrives later through ModbusResponse once the worker
        ' has sent it.
        _commands.Add(modbusReq)
    End Sub

    Private Sub ProcessCommands()
        Dim factory = New ModbusFactory()
        Dim master As IModbusMaster = factory.CreateMaster(_socket)
        master.Transport.WriteTimeout = TimeoutMS
        master.Transport.ReadTimeout = TimeoutMS
        dim request as ModbusRequest = Nothing
        ' Captured locally so a later connect replacing _cancelPumpMessages cannot change which
        ' token this worker watches or its final cancellation check.
        Dim cancelSource = _cancelPumpMessages
        Do
            Try
                ' Blocks until a request is queued; a cancel from Disconnect surfaces as
                ' OperationCanceledException and ends the loop.
                request = _commands.Take(cancelSource.Token)
                ' Coil numbers are shifted down by one, so a request with Coil 5 writes coil
                ' address 4.
                master.WriteSingleCoil(request.UnitId, request.Coil- 1, request.CoilValue)
                request.Response = ModbusRequest.ResponseCode.OK
                RaiseEvent ModbusResponse(Me, request)
            Catch ex As SlaveException
                If request IsNot Nothing
                    ActivityLog.LogError(Me,$"Modbus error issuing command:{request}")
                    request.Response = ModbusRequest.ResponseCode.Err
                    RaiseEvent ModbusResponse(Me, request)
                Else 
                    ActivityLog.LogError(Me,$"Modbus error without command.")
                End If
            Catch ex As IndexOutOfRangeException
                Exit Do
            Catch ex As InvalidOperationException
                Exit Do
            Catch ex As ArgumentNullException
                Exit Do
            Catch ex As IO.IOException
                Exit Do
            Catch ex As OperationCanceledException
                Exit Do
            End Try
        Loop
        ActivityLog.LogWarn(Me,
                             "Stopped sending messages to Modbus effect.")
        ' Disconnects only when the loop ended on its own, for example after an IOException; after
        ' a cancel from Disconnect the socket is already released.
        If Not cancelSource.IsCancellationRequested Then Disconnect()
    End Sub

    ''' <summary>
    ''' Synchronizes connection settings from another connection.
    ''' </summary>
    Public Sub CopyFrom(connection As IConnection) Implements IConnection.CopyFrom
        ' Throws InvalidCastException unless the source is a ConnectionModbus.
        Dim comm = CType(connection, ConnectionModbus)
        SetIP(connection.Address)
        SetAutoReconnect(connection.IsAutoReconnect)
        SetPort(comm.Port)
        SetTimeout(comm.TimeoutMS)
    End Sub

    ''' <summary>
    ''' As connections can queue multiple responses, raise this event
    ''' for each response received - unlike Serial port connection, where
    ''' only the most recent response is stored.
    ''' </summary>
    ''' <param name="req">The original request.</param>
    Protected Sub OnResponseReceived(req As ModbusRequest)
        RaiseEvent ModbusResponse(Me, req)
    End Sub

    Public Function IsBusy() As Boolean Implements IConnection.IsBusy
        ' True only when more than one request is waiting, so a single queued request does not
        ' count as busy; ConnectionPoller skips a poll while this is true.
        Return _commands.Count > 1
    End Function

    Public Property IsSynchronized As Boolean

    Public Sub InitiateMultiConnectionSync() Implements IConnection.InitiateMultiConnectionSync
        'For ModbusTCP - multi-connection sync is not supported.
        'Do Nothing.
    End Sub

    Public Sub EndMultiConnectionSync() Implements IConnection.EndMultiConnectionSync
        'For ModbusTCP - multi connection sync is not supported.
        'Do Nothing.
    End Sub


    Public Sub SetSyncDelegate(getMsg As ConnectionSynchronizedMessageGetter) Implements IConnection.SetSyncDelegate
        'For ModbusTCP - multi connection sync is not supported.
        'Do Nothing
    End Sub

    Public Overrides Function ToString() As String
        Return $"ModbusTCP Connection IP: {Address}, Port: {Port}"
    End Function
End Class
