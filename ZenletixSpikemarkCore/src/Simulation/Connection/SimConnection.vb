' Stands in for a device connection by routing string requests to an in-process StagehandSim
' rather than a network. Connect starts a timer that calls the simulator's Update with
' Environment.TickCount every 30 ms, and Disconnect stops it. IssueRequest hands requests straight
' to the simulator, whose RequestProcessed event comes back through ReceiveResponse and is raised
' again as ResponseReceived. While the synchronized flag is set, each tick asks the sync delegate
' for a message, sends the first non-Nothing one and clears the flag. Simulator must be assigned
' before Connect or IssueRequest is called.
Imports System.Threading

Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore.Simulation.Stagehand

Namespace Simulation.Connection

    Public Class SimConnection
        Inherits PersistableComponent
        Implements IConnection

        Private _simulator As StagehandSim
        Private _tickTimer As Timer
        Private _requestToSend() As String = {}

        ''' <summary>
        ''' Tick period in milliseconds, passed as the period to Timer.Change when connecting.
        ''' </summary>
        Private Const POLLING_INTERVAL As Integer = 30
        Private _cachedPollingInterval As Integer



        Private _address As String

        'Current IP address of PLC (or whatever is connecting to)
        Public Property Address As String Implements IConnection.Address
            Get
                Return _address
            End Get
            Set(value As String)
                ' Only a real change logs, raises PropertyChanged and sets IsDirty, so assigning
                ' the same address again leaves the component unmarked.
                If value <> _address Then
                    ActivityLog.LogInfo(Me, String.Format("Changing ip address from {0} to {1}", _address, value))
                    _address = value
                    NotifyPropertyChanged("Address")
                    Me.IsDirty = True
                End If
            End Set

        End Property

        Public Sub SetIP(ip As String) Implements IConnection.SetIP
            Me.Address = ip
        End Sub


        'Derived status (connected, disconnected) of connection
        Private _status As ConnectionState = ConnectionState.Disconnected
        Public Property Status As ConnectionState Implements IConnection.Status
            Get
                Return _status
            End Get
            Protected Set(value As ConnectionState)
                ' Unlike Address and IsAutoReconnect, a status change does not set IsDirty.
                If value <> _status Then
                    _status = value
                    NotifyPropertyChanged("Status")
                End If
            End Set


        End Property


        'This property indicates whether SA should attempt to automatically restore and reconnect to this PLC.
        'And by automatically, in this context, it means Automatic connection restoration after N consecutive
        'failures of all polls' reads, writes, or connection attempts (whatever activity happens 1st)
        Private _isAutoReconnect As Boolean

        Public Property IsAutoReconnect As Boolean Implements IConnection.IsAutoReconnect
            Get
                Return _isAutoReconnect
            End Get
            Set(value As Boolean)
                If value <> _isAutoReconnect Then
                    _isAutoReconnect = value
                    ActivityLog.LogTrace(Me, String.Format("Is auto reconnect {0}", value))
                    NotifyPropertyChanged("IsAutoReconnect")
                    Me.IsDirty = True
                End If
            End Set
        End Property

        'Sets autoreconnect, the variable that controls the attempts to automatically reconnect.
        Public Sub SetAutoReconnect(ByVal autoReconnect As Boolean) Implements IConnection.SetAutoReconnect
            IsAutoReconnect = autoReconnect
        End Sub

        Public Property Simulator As StagehandSim
            Get
                Return _simulator
            End Get
            Set(value As StagehandSim)
                ' Detaching from the old simulator first keeps its responses from still reaching
                ' this connection after a swap.
                If value IsNot _simulator Then
                    If _simulator IsNot Nothing Then
                        RemoveHandler _simulator.RequestProcessed, AddressOf ReceiveResponse
                    End If
                    _simulator = value
                    AddHandler _simulator.RequestProcessed, AddressOf ReceiveResponse
                    Me.NotifyPropertyChanged("Simulator")
                End If
            End Set
        End Property
        Private _syncDelegate As ConnectionSynchronizedMessageGetter
        Public Event ResponseReceived As IConnection.ResponseReceivedEventHandler Implements IConnection.ResponseReceived
        Public Event ConnectionSynchronized As IConnection.ConnectionSynchronizedEventHandler Implements IConnection.ConnectionSynchronized

        Public Property NetworkLatency As Integer = 0

        Public Sub New()
            Me.New("")
        End Sub
        Public Sub New(Optional address As String = "")
            _address = address
            ' Due time and period are both Infinite, so no tick runs until Connect changes the
            ' timer.
            _tickTimer = New Timer(AddressOf DoTick, Nothing, Timeout.Infinite, Timeout.Infinite)
        End Sub

        ''' <summary>
        ''' Runs on a thread-pool thread once per period; the simulator is advanced before any sync
        ''' message is sent in the same tick.
        ''' </summary>
        Private Sub DoTick(state As Object)
            Simulator.Update(Environment.TickCount)
            If IsSynchronized AndAlso Me._syncDelegate IsNot Nothing Then
                Dim msg = Me._syncDelegate(Me)
                If msg IsNot Nothing Then
                    Me.IssueRequest(msg)
                    ' Clearing the flag right after issuing means the delegate's message is sent
                    ' once, and ConnectionSynchronized is not raised on that tick.
                    EndMultiConnectionSync()
                End If
            End If
            ' Raised on every tick while the flag stays set, i.e. while no delegate is set or it
            ' keeps returning Nothing.
            If IsSynchronized Then
                RaiseEvent ConnectionSynchronized(Me)
            End If
        End Sub

        Private Sub SetStatus(ByVal newStatus As ConnectionState)
            Status = newStatus
        End Sub

        Public Sub Disconnect() Implements IConnection.Disconnect
            SetStatus(ConnectionState.Disconnected)
            StopTimer()
        End Sub

        Public Sub Connect() Implements IConnection.Connect
            SetStatus(ConnectionState.Connected)
            StartTimer()
        End Sub

        Private Sub StartTimer()
            ' Due time 0 fires the first tick at once, then every 30 ms, so about 33 ticks per
            ' second.
            _tickTimer.Change(0, POLLING_INTERVAL)
        End Sub


        Private Sub StopTimer()
            ' Setting both values to Infinite halts future callbacks; a callback already running
            ' may still finish.
            _tickTimer.Change(Timeout.Infinite, Timeout.Infinite)
        End Sub

        Public Sub IssueRequest(request As String) Implements IConnection.IssueRequest
            If _simulator Is Nothing Then
                Throw New InvalidOperationException("Cannot issue request because connection does not have a simulator to receive request")
            End If
            ' Processing is synchronous into the simulator; any reply returns only through the
            ' RequestProcessed handler.
            _simulator.ProcessRequest(request)
        End Sub

        Public Sub IssueRequestNow(request As String) Implements IConnection.IssueRequestNow
            ' Requests are never queued here, so this behaves exactly like IssueRequest.
            IssueRequest(request)
        End Sub

        Public Sub IssueBytesRequest(request() As Byte) Implements IConnection.IssueBytesRequest
            Throw New NotImplementedException
        End Sub

        Public Sub ReceiveResponse(sender As Object, response As String)

            ' TrimEnd strips every trailing semicolon, so "OK;;" is passed on as "OK".
            response = response.TrimEnd(";"c)
            RaiseEvent ResponseReceived(Me, response)
        End Sub

        Public Sub CopyFrom(connection As IConnection) Implements IConnection.CopyFrom
            ' Only the address and the auto-reconnect flag are copied; simulator, latency, sync
            ' delegate and status stay as they are.
            Me.Address = connection.Address
            Me.IsAutoReconnect = connection.IsAutoReconnect
        End Sub

        Public Function IsBusy() As Boolean Implements IConnection.IsBusy
            ' Requests go straight to the simulator without a queue, so the connection always
            ' reports itself not busy.
            Return False
        End Function

        Public Property IsSynchronized As Boolean

        Public Sub InitiateMultiConnectionSync() Implements IConnection.InitiateMultiConnectionSync
            Me.IsSynchronized = True
        End Sub

        Public Sub EndMultiConnectionSync() Implements IConnection.EndMultiConnectionSync
            Me.IsSynchronized = False
        End Sub

        Public Sub SetSyncDelegate(ByVal getMsg As ConnectionSynchronizedMessageGetter) Implements IConnection.SetSyncDelegate
            ' The delegate is read on each tick while the connection is synchronized; passing
            ' Nothing stops any message from being sent.
            Me._syncDelegate = getMsg
        End Sub

        Public Overrides Function ToString() As String
            Return "Simulator Address " & Me.Address
        End Function

    End Class

End Namespace
