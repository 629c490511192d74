' Runs a text protocol over a serial port using three threads. Connect starts a manager thread
' that opens the port, starts one send thread and one receive thread, and waits until either one
' ends. Requests pass through IssueRequest into a blocking queue that the send thread drains. The
' port's DataReceived event sets a signal that wakes the receive thread, which reads
' ';'-terminated responses and raises ResponseReceived. Each connection attempt gets a fresh queue
' and cancellation source, and Disconnect completes the queue and cancels the token so both worker
' threads stop; the manager loop then reopens the port while IsAutoReconnect is set.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Threading
Imports ZENLETIX.Logging

Public Class ConnectionSerial : Inherits PersistableComponent : Implements IConnection

    Private _sendMessageSignal As New EventWaitHandle(False, EventResetMode.AutoReset)
    ''' <summary>
    ''' RunConnection replaces this with a new queue on every connection attempt, so requests left
    ''' in an earlier queue are not sent after a reconnect.
    ''' </summary>
    Private _sendMsgQueue As New BlockingCollection(Of String)(New ConcurrentQueue(Of String))
    ''' <summary>
    ''' Manual reset, so a DataReceived that arrives while a read is in progress stays set until
    ''' RecvMsg resets it before its next drain.
    ''' </summary>
    Private _recvMessageSignal As New EventWaitHandle(False, EventResetMode.ManualReset)
    ''' <summary>
    ''' SendMsg and RecvMsg each set their own complete signal in their Finally block when they end.
    ''' RunConnection waits on either signal to start teardown, and resets both before starting new
    ''' threads.
    ''' </summary>
    Private _sendMsgCompleteSignal As New EventWaitHandle(False, EventResetMode.ManualReset)
    Private _recvMsgCompleteSignal As New EventWaitHandle(False, EventResetMode.ManualReset)
    Private _sendMsgThread As Thread
    Private _recvMsgThread As Thread
    ''' <summary>
    ''' Runs RunConnection, which owns opening and closing the port and moving Status from
    ''' Connecting to Disconnected.
    ''' </summary>
    Private _connectionTaskManager As Thread
    Private _sendRecvCancellationTokenSource As CancellationTokenSource
    ''' <summary>
    ''' Milliseconds that RunConnection sleeps after a failed port open before the loop condition is
    ''' checked.
    ''' </summary>
    Public Const RETRY_TIME As Integer = 500
    ''' <summary>
    ''' Read and write timeout in milliseconds, applied after every open.
    ''' </summary>
    Private Const SERIAL_TIMEOUT As Integer = 5000
    ''' <summary>
    ''' Terminates each outgoing message and, as the port's NewLine, each incoming response.
    ''' </summary>
    Private Const DELIMETER As String = ";"

    Public Event ResponseReceived As IConnection.ResponseReceivedEventHandler Implements IConnection.ResponseReceived
    Public Event ConnectionSynchronized As IConnection.ConnectionSynchronizedEventHandler Implements IConnection.ConnectionSynchronized

    Private _port As ISerialPort
    Private _portName As String
    Private _state As ConnectionState = ConnectionState.Disconnected

    Public Property IsSynchronized As Boolean

    Private _autoReconnect As Boolean = False
    ''' <summary>
    ''' Starts True and becomes False only when a response beginning with "15," is read; Disconnect
    ''' sets it back to True.
    ''' </summary>
    Private _isBusy As Boolean = True

    ''' <summary>
    ''' The port name stays unset, so SetupSerialPort fails until Address is assigned.
    ''' </summary>
    Public Sub New(port As ISerialPort)
        Me._port = port
    End Sub

    Public Sub New(port As String)
        Me.New()
        Me._portName = port
    End Sub

    Public Sub New()
        Me._port = New SerialPortWrapper
    End Sub

    Public Property Address As String Implements IConnection.Address
        Get
            Return Me._portName
        End Get
        Set(value As String)
            ' RunConnection reads the port name on every open attempt, so a change made while
            ' connected takes effect only on the next reconnect.
            If Not value = Me._portName Then
                Me._portName = value
                NotifyPropertyChanged("Address")
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Sub SetIP(ip As String) Implements IConnection.SetIP
        Me.Address = ip
    End Sub

    Public Property Status As ConnectionState Implements IConnection.Status
        Get
            Return Me._state
        End Get
        Protected Set(Value As ConnectionState)
            If Not Value = Me._state Then
                Me._state = Value
                NotifyPropertyChanged("Status")
            End If
        End Set
    End Property

    Public Property IsAutoReconnect As Boolean Implements IConnection.IsAutoReconnect
        Get
            Return Me._autoReconnect
        End Get
        Set(value As Boolean)
            SetAutoReconnect(value)
        End Set
    End Property

    Public Sub SetAutoReconnect(autoReconnect As Boolean) Implements IConnection.SetAutoReconnect
        If Not Me._autoReconnect = autoReconnect Then
            Me._autoReconnect = autoReconnect
            ActivityLog.LogTrace(Me, String.Format("{0} Is auto reconnect {1}", Me.Address, autoReconnect))
            NotifyPropertyChanged("IsAutoReconnect")
        End If
    End Sub

    ''' <summary>
    ''' Only requests shutdown by completing the queue and cancelling the workers; the manager
    ''' thread then closes the port and sets Disconnected. A second call while Disconnecting repeats
    ''' DisconnectMessaging, whose checks skip steps already done.
    ''' </summary>
    Public Sub Disconnect() Implements IConnection.Disconnect
        If Not Me.Status = ConnectionState.Disconnected Then
            Try
                Me.Status = ConnectionState.Disconnecting
                Me._isBusy = True
                DisconnectMessaging()
            Catch ex As Exception
                ActivityLog.LogException(ex)
            End Try
        End If
    End Sub

    Private Sub DisconnectMessaging()
        If Me._port IsNot Nothing Then
            ' Detached first so that no further DataReceived wakes the receive thread during
            ' teardown.
            RemoveHandler Me._port.DataReceived, AddressOf SetRecvMsgSignal
        End If
        ' CompleteAdding makes Take fail once the queue is empty, which ends SendMsg. Cancel
        ' interrupts a blocked Take and the receive thread's wait.
        If Me._sendMsgQueue IsNot Nothing AndAlso
                Not Me._sendMsgQueue.IsAddingCompleted Then
            Me._sendMsgQueue.CompleteAdding()
        End If
        If Me._sendRecvCancellationTokenSource IsNot Nothing AndAlso
                Not Me._sendRecvCancellationTokenSource.IsCancellationRequested Then
            Me._sendRecvCancellationTokenSource.Cancel()
        End If
    End Sub

    Public Sub Connect() Implements IConnection.Connect
        ' Ignored unless fully Disconnected, so a Connect during Connecting, Connected or
        ' Disconnecting starts no second manager thread.
        If Me.Status = ConnectionState.Disconnected Then
            Me.Status = ConnectionState.Connecting
            ActivityLog.LogDebug(Me, String.Format("Starting up new connect thread for port {0}", Me.Address))
            Me._connectionTaskManager = New Thread(AddressOf RunConnection)
            Me._connectionTaskManager.Name = String.Format("Connection manager thread port {0}", Me.Address)
            Me._connectionTaskManager.Start()
        End If
    End Sub

    Private Function SetupSerialPort() As Boolean
        Try
            ' The name must be one that GetPortNames reports; an empty or unlisted name is logged
            ' and counted as a failed attempt.
            If String.IsNullOrEmpty(Me._portName) _
                    Or Not Me._port.GetPortNames.Contains(Me._portName) Then
                ActivityLog.LogWarn(Me,
                                String.Format("Attempting to connect to a serial port that does not exist: {0}", Me._portName))
                Return False
            End If
            ' Timeouts and the ';' NewLine are set after every Open, so ReadLine in
            ' ReadPendingMsgs splits responses on the delimiter and waits at most SERIAL_TIMEOUT.
            Me._port.Open(Me._portName, 115200)
            Me._port.ReadTimeout = SERIAL_TIMEOUT
            Me._port.WriteTimeout = SERIAL_TIMEOUT
            Me._port.NewLine = ";"
        Catch ex As Exception
            ActivityLog.LogException(ex)
            Return False
        End Try
        Return True
    End Function

    Private Sub RunConnection()
        ' Each pass is one connection attempt. The loop test reads IsAutoReconnect after teardown,
        ' so an external Disconnect while auto reconnect is on leads to a new attempt.
        Do
            Me.Status = ConnectionState.Connecting
            ' Continue Do jumps to the Loop While test, so with auto reconnect off a failed open
            ' ends the thread after one RETRY_TIME pause.
            If Not SetupSerialPort() Then
                Thread.Sleep(RETRY_TIME)
                Continue Do
            End If

            ' The last teardown completed the previous queue and cancelled the previous token, so
            ' neither could serve a new attempt.
            Me._sendMsgQueue = New BlockingCollection(Of String)(New ConcurrentQueue(Of String))
            Me._sendRecvCancellationTokenSource = New CancellationTokenSource
            Me._port.Clear()

            ' The handler is attached before the receive thread starts, but SetRecvMsgSignal
            ' ignores events until that thread is alive. Bytes arriving in that gap wait in the
            ' port and are read by the drain after the next DataReceived.
            AddHandler Me._port.DataReceived, AddressOf SetRecvMsgSignal
            ' Reset before the threads start so that the WaitAny below reacts only to this
            ' attempt's threads.
            Me._sendMsgCompleteSignal.Reset()
            Me._recvMsgCompleteSignal.Reset()
            Me._sendMsgThread = New Thread(Sub()
                                               Dim cancellationToken As CancellationToken = Me._sendRecvCancellationTokenSource.Token
                                               SendMsg(cancellationToken)
                                           End Sub)
            Me._sendMsgThread.Name = String.Format("Serial Connection {0} Send Thread", Me._portName)
            Me._recvMsgThread = New Thread(Sub()
                                               Dim cancellationToken As CancellationToken = Me._sendRecvCancellationTokenSource.Token
                                               RecvMsg(cancellationToken)
                                           End Sub)
            Me._recvMsgThread.Name = String.Format("Serial Connection {0} Recv Thread", Me._portName)
            Me._sendMsgThread.Start()
            Me._recvMsgThread.Start()
            ' Set only after both threads start, so IssueRequest rejects requests until the send
            ' queue is being served.
            Me.Status = ConnectionState.Connected

            ' Whichever worker ends first triggers teardown; Disconnect then stops the other one
            ' through the completed queue and the cancelled token.
            WaitHandle.WaitAny({Me._sendMsgCompleteSignal, Me._recvMsgCompleteSignal})
            Disconnect()
            If Me._port IsNot Nothing Then Me._port.Close()
            Me.Status = ConnectionState.Disconnected
            ActivityLog.LogDebug(Me, String.Format("{0} Finalizing Disconnect", Me.Address))
        Loop While IsAutoReconnect
        ' Reached when IsAutoReconnect is false at the loop test. Status may still be Connecting
        ' here, so Disconnect runs its full path before the final Disconnected.
        Disconnect()
        Me.Status = ConnectionState.Disconnected

    End Sub

    Public Sub IssueRequest(request As String) Implements IConnection.IssueRequest
        ' Requests made while not Connected are dropped without notice.
        If Me.Status = ConnectionState.Connected And Me._port IsNot Nothing And Me._port.IsOpen Then
            ValidateMessage(request)
            ' Queued for the current attempt; SendMsg writes queued requests one at a time in
            ' order.
            Me._sendMsgQueue.Add(request)
        End If
    End Sub

    ''' <summary>
    ''' ByRef lets the appended delimiter reach the caller's variable. For example, "A" becomes
    ''' "A;", while "A;B" becomes "A;B;" and is logged for having two delimiters, but is still
    ''' queued.
    ''' </summary>
    Private Sub ValidateMessage(ByRef message As String)
        If Not message.EndsWith(DELIMETER) Then
            message = (message & DELIMETER)
        End If
        If message.Count(Function(character) character = DELIMETER) > 1 Then
            ActivityLog.LogWarn(Me, String.Format("Message contains more than one delimiter: {0}", message))
        End If
    End Sub

    Public Sub IssueRequestNow(request As String) Implements IConnection.IssueRequestNow
        ' Takes the same path as IssueRequest, so the request joins the back of the queue with no
        ' priority.
        IssueRequest(request)
    End Sub

    Public Function IsBusy() As Boolean Implements IConnection.IsBusy
        Return Me._isBusy
    End Function

    Public Sub IssueBytesRequest(request() As Byte) Implements IConnection.IssueBytesRequest
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Copies the port name and the auto reconnect setting.
    ''' </summary>
    Public Sub CopyFrom(connection As IConnection) Implements IConnection.CopyFrom
        Me.Address = connection.Address
        Me.IsAutoReconnect = connection.IsAutoReconnect
    End Sub

    ''' <summary>
    ''' Messages go out in queue order; this connection never raises ConnectionSynchronized, and
    ''' the sync members below do nothing.
    ''' </summary>
    Public Sub InitiateMultiConnectionSync() Implements IConnection.InitiateMultiConnectionSync
    End Sub

    Public Sub EndMultiConnectionSync() Implements IConnection.EndMultiConnectionSync
    End Sub

    Public Sub SetSyncDelegate(getMsg As ConnectionSynchronizedMessageGetter) Implements IConnection.SetSyncDelegate
    End Sub

    ''' <summary>
    ''' False before the first Connect, when no send thread exists yet, and after the thread
    ''' finishes.
    ''' </summary>
    Public Function IsSendActive() As Boolean
        Return Me._sendMsgThread IsNot Nothing _
                        AndAlso Me._sendMsgThread.IsAlive _
                        AndAlso Not Me._sendMsgThread.ThreadState = ThreadState.Stopped
    End Function

    Public Function IsRecvActive() As Boolean
        Return Me._recvMsgThread IsNot Nothing _
                        AndAlso Me._recvMsgThread.IsAlive _
                        AndAlso Not Me._recvMsgThread.ThreadState = ThreadState.Stopped
    End Function

    ''' <summary>
    ''' DataReceived handler; it only sets the signal, so all reading happens on the receive thread.
    ''' </summary>
    Private Sub SetRecvMsgSignal()
        If Me.IsRecvActive Then Me._recvMessageSignal.Set()
    End Sub

    Private Sub RecvMsg(ByRef token As CancellationToken)
        Try
            While Me._port IsNot Nothing And Me._port.IsOpen
                ' Index 1 is the token's handle, meaning Disconnect cancelled; index 0 means data
                ' arrived.
                Dim waitSignal As Integer = WaitHandle.WaitAny(New WaitHandle() {Me._recvMessageSignal, token.WaitHandle})
                If waitSignal = 1 Then
                    ActivityLog.LogInfo(Me, String.Format("{0} Receiving thread exiting", Me.Address))
                    Exit While
                End If
                Me._recvMessageSignal.Reset()
                ReadPendingMsgs(token)
            End While
        Catch ex As OperationCanceledException
            ActivityLog.LogInfo(Me, String.Format("{0} Receiving thread exiting", Me.Address))
        Catch ex As Exception
            ActivityLog.LogException(ex)
        Finally
            Me._recvMessageSignal.Reset()
            ' Wakes RunConnection, which then tears down the send side as well.
            Me._recvMsgCompleteSignal.Set()
        End Try
    End Sub

    Private Sub ReadPendingMsgs(ByRef token As CancellationToken)
        ' Drains every response present. A read timeout is logged and the loop retries while bytes
        ' remain; any other error ends this drain but not the receive thread.
        While Me._port.BytesToRead > 0
            Try
                If Me._port Is Nothing Or Not Me._port.IsOpen Or token.IsCancellationRequested Then Exit While
                Dim responseMsg As String = Me._port.ReadLine
                If responseMsg.StartsWith("15,") Then Me._isBusy = False
                ' Handlers run on the receive thread, so a slow handler delays the next read, and
                ' an exception from a handler is logged and ends this drain.
                RaiseEvent ResponseReceived(Me, responseMsg)
            Catch timeout As TimeoutException
                ActivityLog.LogWarn(Me, String.Format("{0} Serial port read buffer timed out - tossing data", Me.Address))
            Catch ex As OperationCanceledException
                ActivityLog.LogInfo(Me, String.Format("{0} Receiving thread exiting", Me.Address))
                Exit While
            Catch ex As Exception
                ActivityLog.LogException(ex)
                Exit While
            End Try
        End While
    End Sub

    Private Sub SendMsg(ByRef token As CancellationToken)
        Try
            Dim currentMessage As String
            ' IsCompleted becomes true only after CompleteAdding and once the queue is empty.
            While Not Me._sendMsgQueue.IsCompleted And Not token.IsCancellationRequested
                currentMessage = Nothing
                Try
                    ' Blocks until a request arrives. InvalidOperationException means the queue
                    ' was completed and emptied; OperationCanceledException means the token was
                    ' cancelled.
                    currentMessage = Me._sendMsgQueue.Take(token)
                Catch ex As InvalidOperationException
                    Exit While
                Catch ex As OperationCanceledException
                    ActivityLog.LogInfo(Me, String.Format("{0} Sending thread exiting", Me.Address))
                    Exit While
                Catch ex As Exception
                    ActivityLog.LogException(ex)
                    Exit While
                End Try

                If Not currentMessage Is Nothing Then
                    Try
                        ' Removes the trailing ';' that ValidateMessage guaranteed; WriteLine then
                        ' ends the message with the port's NewLine, also ';'. For example, a
                        ' queued "A;" goes out as "A" followed by NewLine.
                        Me._port.WriteLine(currentMessage.Remove(currentMessage.Length - DELIMETER.Length))
                    Catch ex As IOException
                        ActivityLog.LogError(Me, String.Format("{0} Could not write message to serial port ", Me.Address) & currentMessage.Replace(";", ""))
                    End Try
                End If
            End While
        Catch ex As Exception
            ActivityLog.LogError(Me, ex.ToString)
        Finally
            Me._sendMsgCompleteSignal.Set()
        End Try
    End Sub
End Class
