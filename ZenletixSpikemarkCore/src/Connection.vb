Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports ZENLETIX.Logging.ActivityLog

''' <summary>
''' Models a single connection back to the server running the ZENLETIX comptuer product
''' Responsible for connection back to server and command delivery latency
''' </summary>
Public Class Connection
    Inherits PersistableComponent
    Implements IConnection

    ''' <summary>
    ''' Main state change event handler
    ''' </summary>
    ''' <param name="sender">The sender.</param>
    Public Delegate Sub StateChanged(sender As Connection)


    ''' <summary>
    ''' DELIMITER used to separate messages coming back from device - should be read method
    ''' </summary>
    Private Const DELIMITER As Integer = 59

    ''' <summary>
    ''' The socket timeout (ms)
    ''' </summary>
    Private Const SOCKET_TIMEOUT As Integer = 7000

    ''' <summary>
    ''' Default IP for a stagehand - should be different for other devices
    ''' </summary>
    Private Const PrivateIP As String = "192.168.10.32"

    ''' <summary>
    ''' Main port for a stagehand - should be different for other devices
    ''' </summary>
    Private Shared ReadOnly PORT = 1111

    ''' <summary>
    ''' The local _socket connected to the machine
    ''' </summary>
    Private _socket As TcpClient

    ''' <summary>
    ''' The low priority commands sent to the Stagehands for this connection
    ''' </summary>
    Protected _lowPriorityCommands As BlockingCollection(Of String)

    ''' <summary>
    ''' The high priority commands sent to the Stagehands for this connection
    ''' </summary>
    Protected _highPriorityCommands As BlockingCollection(Of String)

    ''' <summary>
    ''' The cancel pump messages cts
    ''' </summary>
    Private _cancelPumpMessages As CancellationTokenSource

    ''' <summary>
    ''' The network latency stopwatch
    ''' </summary>
    Private _networkLatencyStopwatch As Stopwatch

    ''' <summary>
    ''' Holds the flag showing if we have to send a synchronize message
    ''' </summary>
    Private _synchronizedMessage As Boolean = False

    ''' <summary>
    ''' The address of the device on the network
    ''' </summary>
    Private _address As String

    ''' <summary>
    ''' The state of the connection to the Stagehand
    ''' </summary>
    Private _state As ConnectionState = ConnectionState.Disconnected

    ''' <summary>
    ''' Holds information about whether we should try to reconnect when the connection drops
    ''' </summary>
    Private _autoReconnect As Boolean = False

    ''' <summary>
    ''' The network latency in ms
    ''' </summary>
    Private _networkLatency As Integer

    ''' <summary>
    ''' The used as part of The multiple connection synchronization
    ''' </summary>
    Private _isSynchronized As Boolean = False

    ''' <summary>
    ''' The delegate to call for messages to sych with the stagehands
    ''' </summary>
    Private _syncMessageGetter As ConnectionSynchronizedMessageGetter

    ''' <summary>
    ''' Raised when a response has been received
    ''' </summary>
    Public Event ResponseReceived As IConnection.ResponseReceivedEventHandler Implements IConnection.ResponseReceived

    ''' <summary>
    ''' Raised when the connection has been synchronized
    ''' </summary>
    Public Event ConnectionSynchronized As IConnection.ConnectionSynchronizedEventHandler Implements IConnection.ConnectionSynchronized

    ''' <summary>
    ''' Initializes a new instance of the <see cref="Connection" /> class.
    ''' </summary>
    Public Sub New()
        Me.New(PrivateIP)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="Connection" /> class.
    ''' </summary>
    ''' <param name="ip">The ip.</param>
    Public Sub New(Optional ByVal ip As String = PrivateIP)
        _address = ip
    End Sub

    ''' <summary>
    ''' Gets or sets the address.
    ''' </summary>
    ''' <value>The address.</value>
    Public Property Address As String Implements IConnection.Address
        Get
            Return _address
        End Get
        <AuthorizationAspect(PermissionName:="IP Address")>
        Set(value As String)
            SetIP(value)
        End Set
    End Property

    ''' <summary>
    ''' Sets IP.
    ''' </summary>
    ''' <param name="ip">The ip.</param>
    Public Sub SetIP(ip As String) Implements IConnection.SetIP
        ' Parse throws for a null or unparsable string before anything changes, so a bad value
        ' leaves the old address in place.
        Dim parsedAddress As System.Net.IPAddress = System.Net.IPAddress.Parse(ip)
        LogInfo(Me, $"Changing ip address from {_address} to {ip}")
        _address = ip
        NotifyPropertyChanged("Address")
        Me.IsDirty = True
    End Sub

    ''' <summary>
    ''' Gets the status.
    ''' </summary>
    ''' <value>The status.</value>
    Public Property Status As ConnectionState Implements IConnection.Status
        Get
            Return _state
        End Get
        Protected Set(value As ConnectionState)
            If value <> _state Then
                _state = value
                NotifyPropertyChanged("Status")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets a value indicating whether this instance is automatic reconnect.
    ''' </summary>
    ''' <value><c>true</c> if this instance is automatic reconnect; otherwise, <c>false</c>.</value>
    Public Property IsAutoReconnect As Boolean Implements IConnection.IsAutoReconnect
        Get
            Return _autoReconnect
        End Get
        <AuthorizationAspect(PermissionName:="Auto Reconnect")>
        Set(value As Boolean)
            SetAutoReconnect(value)
        End Set
    End Property

    ''' <summary>
    ''' Sets a value indicating whether [automatic reconnect].
    ''' </summary>
    ''' <param name="autoReconnect">if set to <c>true</c> [automatic reconnect].</param>
    Public Sub SetAutoReconnect(autoReconnect As Boolean) Implements IConnection.SetAutoReconnect
        If _autoReconnect <> autoReconnect Then
            _autoReconnect = autoReconnect
            LogTrace(Me, $"Is auto reconnect {autoReconnect}")
            NotifyPropertyChanged("IsAutoReconnect")
            Me.IsDirty = True
        End If
    End Sub

    ''' <summary>
    ''' Gets the most recent network latency time (ms).
    ''' </summary>
    ''' <value>The network latency.</value>
    Public Property NetworkLatency As Integer
        Get
            Return _networkLatency
        End Get
        Private Set(value As Integer)
            If value <> _networkLatency Then
                _networkLatency = value
                NotifyPropertyChanged("NetworkLatency")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets a value indicating whether this instance is synchronized.
    ''' </summary>
    ''' <value><c>true</c> if this instance is synchronized; otherwise, <c>false</c>.</value>
    Public Property IsSynchronized As Boolean
        Get
            Return _isSynchronized
        End Get
        Protected Set(Value As Boolean)
            If _isSynchronized <> Value Then
                _isSynchronized = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Disconnects this instance.
    ''' </summary>
    Public Sub Disconnect() Implements IConnection.Disconnect

        'Raise event with no duration if disconnected
        Dim sock As TcpClient = Interlocked.Exchange(_socket, Nothing)
        If sock IsNot Nothing Then
            Try
                ' Cancelling wakes a Take that is blocked in PopCommand. If the token source
                ' was already disposed, the exception is ignored so the socket still gets
                ' closed.
                If (_cancelPumpMessages IsNot Nothing) Then
                    _cancelPumpMessages.Cancel()
                End If
            Catch ex As ObjectDisposedException
            End Try
            ' Closing the client makes any pending read or write in ProcessCommands throw.
            ' That ends the pump loop, which, cancelled here, does not call Disconnect again. A
            ' repeated call finds _socket Nothing and only resets the status and the sync flags.
            sock.Close()

        End If

        Status = ConnectionState.Disconnected

        ' This clears the sync request so PopCommand's sync loop cannot keep running after
        ' disconnect.
        EndMultiConnectionSync()


    End Sub



    ''' <summary>
    ''' Connects this instance.
    ''' </summary>
    Public Sub Connect() Implements IConnection.Connect

        ' The early return applies only when already connected. Otherwise any earlier client
        ' is closed and a new TcpClient replaces it.
        If _socket IsNot Nothing And Status = ConnectionState.Connected Then
            Exit Sub
        End If

        Dim earlier As TcpClient = _socket
        _socket = New TcpClient()
        If earlier IsNot Nothing Then
            earlier.Close()
        End If

        Try

            ' The client is passed as the async state so ConnectFinished completes the same
            ' client that started this attempt.
            _socket.BeginConnect(IPAddress.Parse(Address), PORT, AddressOf ConnectFinished, _socket)
            Status = ConnectionState.Connecting

        Catch ex As Exception

            ' An unparsable Address ends up here, and no connection attempt is made.
            LogException(ex)

        End Try

    End Sub

    ''' <summary>
    ''' process the connection result of BeginConnect
    ''' </summary>
    ''' <param name="ar"></param>
    Private Sub ConnectFinished(ar As IAsyncResult)

        Try
            ' A client that a later Connect or Disconnect has closed and replaced is left alone,
            ' so its failed attempt cannot disconnect the current one.
            If ar.AsyncState IsNot _socket Then Exit Sub
            _socket.EndConnect(ar)
            ' Queues are created only once a connection succeeds. Each reconnect gets new
            ' queues, so commands still queued from the previous session are dropped.
            InitiateQueues()

            ' There is one pump thread per successful connection, and it exits when the stream
            ' fails or the token is cancelled.
            Dim ct As New Threading.Thread(AddressOf ProcessCommands)
            ct.Start()

            Status = ConnectionState.Connected
        Catch e As System.Net.Sockets.SocketException
            ' Any of these failures resets the status to Disconnected.
            Disconnect()
        Catch eio As System.InvalidOperationException
            Disconnect()
        Catch en As System.NullReferenceException
            Disconnect()
        End Try
    End Sub

    ''' <summary>
    ''' Send string commands to the Stagehands
    ''' </summary>
    ''' <param name="request">The request to send.</param>
    Public Sub IssueRequest(request As String) Implements IConnection.IssueRequest
        ' Before the first successful connect the queue is Nothing, so the request is silently
        ' dropped.
        If _lowPriorityCommands IsNot Nothing Then
            _lowPriorityCommands.Add(request)
        End If
    End Sub

    ''' <summary>
    ''' Adds requests to the synchronised high priority queue.
    ''' </summary>
    ''' <param name="request">The request.</param>
    Public Sub IssueRequestNow(request As String) Implements IConnection.IssueRequestNow
        If _highPriorityCommands IsNot Nothing Then
            _highPriorityCommands.Add(request)
        End If
    End Sub

    ''' <summary>
    ''' Adds requests to the high priority queue.
    ''' </summary>
    ''' <param name="request">The request.</param>
    Public Sub IssueBytesRequest(request As Byte()) Implements IConnection.IssueBytesRequest
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Initiate the session to sych with the other Stagehands
    ''' </summary>
    Public Sub InitiateMultiConnectionSync() Implements IConnection.InitiateMultiConnectionSync
        _synchronizedMessage = True
    End Sub

    ''' <summary>
    ''' Ends the multi connection synchronize.
    ''' </summary>
    Public Sub EndMultiConnectionSync() Implements IConnection.EndMultiConnectionSync
        _synchronizedMessage = False
        IsSynchronized = False
    End Sub

    ''' <summary>
    ''' Sets the synchronize delegate to call to get state
    ''' </summary>
    ''' <param name="getMsg">The get messages.</param>
    Public Sub SetSyncDelegate(getMsg As ConnectionSynchronizedMessageGetter) Implements IConnection.SetSyncDelegate
        _syncMessageGetter = getMsg
    End Sub

    ''' <summary>
    ''' function to process batch requests to be place on the queues
    ''' </summary>
    Private Sub ProcessCommands()
        If _socket Is Nothing Then
            Exit Sub
        End If

        Dim response As New StringBuilder()
        Dim cancelSource = _cancelPumpMessages

        Using networkStream As NetworkStream = _socket.GetStream()
            While True
                Dim keepIterating As Boolean

                Try

                    ' A reply that takes longer than SOCKET_TIMEOUT (7000 ms) makes ReadByte
                    ' throw IOException. That ends the pump and disconnects.
                    networkStream.WriteTimeout = SOCKET_TIMEOUT

                    networkStream.ReadTimeout = SOCKET_TIMEOUT

                    'Send batch remove
                    Dim message As Byte() = PopCommand()

                    ' Only one command is in flight at a time. The next one is popped only
                    ' after the DELIMITER byte for this reply has been read.
                    networkStream.Write(message, 0, message.Length)
                    networkStream.Flush()

                    keepIterating = True

                    While keepIterating

                        ' ReadByte returns -1 when the remote side has closed the stream.
                        Dim rc As Integer = networkStream.ReadByte()

                        If rc < 0 Then
                            ' The remote side has closed the stream, so the pump ends and
                            ' disconnects.
                            Throw New IOException("Connection closed by remote device")
                        End If

                        'We have a body response
                        If rc = DELIMITER Then

                            ' The delimiter is not included in the response. Handlers run on
                            ' the pump thread, so a slow handler delays the next send.
                            RaiseEvent ResponseReceived(Me, response.ToString())

                            response.Clear()

                            keepIterating = False

                            IsSynchronized = False

                        Else

                            ' Each byte becomes one character, so multi-byte replies are not
                            ' decoded as text.
                            response.Append(Chr(rc))

                        End If

                    End While

                Catch argumentNullEx As ArgumentNullException
                    LogDebug(Me, "Connection Closed - Argument Null Exception")
                    Exit While
                Catch ioEx As IOException
                    LogDebug(Me, "Connection Closed - IO Exception")
                    Exit While
                Catch objectDisposedEx As ObjectDisposedException
                    LogDebug(Me, "Connection Closed - Object Disposed Exception")
                    Exit While
                Catch OperationCancelledEx As OperationCanceledException
                    ' Take throws this when Disconnect cancels the token.
                    LogDebug(Me, "Connection Closed - Operation Cancelled Exception")
                    Exit While
                Catch ex As Exception
                    LogError(Me, "Connection Closed")
                    LogException(ex)
                    Exit While
                End Try

            End While
        End Using

        LogWarn(Me, "Stopped sending messages to Stagehand")
        ' Unless Disconnect cancelled this pump, Status must reflect that it has stopped. A
        ' cancelled pump leaves alone a session that a later Connect has opened.
        If Not cancelSource.IsCancellationRequested Then Disconnect()
    End Sub

    ''' <summary>
    ''' Converts to a display string and delegates to my Address property.
    ''' </summary>
    ''' <returns>The address.</returns>
    Public Overrides Function ToString() As String
        Return "Connection IP " & Address
    End Function

    ''' <summary>
    ''' Copies from another connection - network, IP Address etc
    ''' </summary>
    ''' <param name="connection"></param>
    Public Sub CopyFrom(connection As IConnection) Implements IConnection.CopyFrom
        SetIP(connection.Address)
        SetAutoReconnect(connection.IsAutoReconnect)
    End Sub

    Public Function IsBusy() As Boolean Implements IConnection.IsBusy
        ' Not connected counts as busy.
        If _lowPriorityCommands Is Nothing Then
            Return True
        End If

        ' One waiting command is not busy; two or more are. For example, Count 1 returns False
        ' and Count 2 returns True.
        Return (_lowPriorityCommands.Count > 1)
    End Function

    ''' <summary>
    ''' Creeate new queues
    ''' </summary>
    Protected Sub InitiateQueues()
        _lowPriorityCommands = New BlockingCollection(Of String)(New ConcurrentQueue(Of String)())
        _highPriorityCommands = New BlockingCollection(Of String)(New ConcurrentQueue(Of String)())
        _cancelPumpMessages = New CancellationTokenSource()
    End Sub

    ''' <summary>
    ''' Block the processing pump and holds it up until the Stagehands answer
    ''' this implements our blocking for slow Stagehands
    ''' </summary>
    ''' <returns>Byte representation of the comand</returns>
    Protected Function PopCommand() As Byte()

        ' While a sync is requested, high priority commands go first, then the message from
        ' the sync delegate. An empty message sets IsSynchronized and raises
        ' ConnectionSynchronized, then the loop tries again, repeating until a message arrives
        ' or the flag is cleared.
        Do While _synchronizedMessage

            If (_highPriorityCommands.Count > 0) Then

                ' Count is checked first so Take does not block while a sync message could be
                ' due. The vbCr terminates every command sent, and ASCII encoding turns
                ' non-ASCII characters into '?'.
                Return ASCIIEncoding.ASCII.GetBytes(_highPriorityCommands.Take(_cancelPumpMessages.Token) & vbCr)

            End If

            If _syncMessageGetter IsNot Nothing Then
                Dim msg As String = _syncMessageGetter(Me)
                If Not String.IsNullOrEmpty(msg) Then
                    ' Sync ends before sending so the next PopCommand call uses the normal
                    ' queues.
                    EndMultiConnectionSync()
                    Return ASCIIEncoding.ASCII.GetBytes(msg & vbCr)
                End If
            End If

            NotifyConnectionSynchronized()
        Loop

        'all of our queue operations assume to be an atomic locking operation - get the check to 0 before trying to take
        If _highPriorityCommands.Count > 0 Then
            ' High priority commands always go out before low priority ones.
            Return ASCIIEncoding.ASCII.GetBytes(_highPriorityCommands.Take(_cancelPumpMessages.Token) & vbCr)
        Else
            ' This blocks until a low priority command arrives or the token is cancelled. A
            ' high priority command added during that wait goes out after it.
            Return ASCIIEncoding.ASCII.GetBytes(_lowPriorityCommands.Take(_cancelPumpMessages.Token) & vbCr)
        End If

    End Function

    ''' <summary>
    ''' called when a response has been received
    ''' </summary>
    ''' <param name="response">The response.</param>
    Private Sub NotifyResponseReceived(response As String)
        RaiseEvent ResponseReceived(Me, response)
    End Sub

    ''' <summary>
    ''' Called when my sync demand has been met
    ''' </summary>
    Private Sub NotifyConnectionSynchronized()
        IsSynchronized = True
        RaiseEvent ConnectionSynchronized(Me)
    End Sub

End Class
