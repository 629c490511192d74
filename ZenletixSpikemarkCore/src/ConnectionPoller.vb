' Periodically feeds requests to a connection: a threading timer calls Poll, which asks the
' supplied PollMethod for request strings and issues each one on the connection. Polling follows
' the connection, starting when its Status changes to Connected and stopping on any other status.
' An exception during a poll marks the poller Aborted and halts the timer until polling is started
' again.
Imports System.ComponentModel
Imports System.Threading
Imports Zenletix.SpikemarkCore.Auth.Aspects

Public Class ConnectionPoller
    Inherits PersistableComponent

    Public Delegate Function PollMethod() As String()
    
    ''' <summary>
    ''' Used as the timer period, so 60 means a poll every 60 milliseconds.
    ''' </summary>
    Private Const DEFAULT_POLLING_INTERVAL As Integer = 60
    
    Private ReadOnly _pollMethod As PollMethod
    Private ReadOnly _pollingTimer As Timer

    Private _requestToSend As String() = {}
    Private _con As IConnection
    Private _pollingInterval As Integer = DEFAULT_POLLING_INTERVAL
    Private disposedValue As Boolean

    Public Sub New(c As IConnection, pm As PollMethod)
        _con = c
        _pollMethod = pm
        ' Created stopped; StartPolling arms it.
        _pollingTimer = New Timer(AddressOf Poll, Nothing, Timeout.Infinite, Timeout.Infinite)
        Me.PollingStatus = PollingStatusEnum.NotPolling
        AddHandler _con.PropertyChanged, AddressOf HandleConnectionPropertyChanged
    End Sub

    Public Property Connection As IConnection
        Get
            Return _con
        End Get
        Set(value As IConnection)
            ' Moves the Status subscription to the new connection so that only it drives polling;
            ' the current polling state is not re-evaluated here.
            RemoveHandler _con.PropertyChanged, AddressOf HandleConnectionPropertyChanged
            _con = value
            AddHandler _con.PropertyChanged, AddressOf HandleConnectionPropertyChanged
        End Set
    End Property

    Public Property PollingInterval As Integer
        Get
            Return _pollingInterval
        End Get
        <AuthorizationAspect(PermissionName:="Polling Interval")>
        Set(value As Integer)
            If value = _pollingInterval Then Exit Property
            ' Negative values are stored as their magnitude; the equality check runs first, so
            ' setting -60 while the interval is 60 still stores 60 and marks dirty.
            value = Math.Abs(value)
            _pollingInterval = value
            IsDirty = True
            UpdatePollingInterval()
            NotifyPropertyChanged("PollingInterval")
        End Set
    End Property

    Public Enum PollingStatusEnum
        Polling
        NotPolling
        Aborted
    End Enum

    Public Property PollingStatus As PollingStatusEnum

    Public Sub StartPolling()
        If PollingStatus = PollingStatusEnum.Polling Then Exit Sub
        PollingStatus = PollingStatusEnum.Polling
        ' Due time 0 fires the first poll at once, then every PollingInterval milliseconds.
        _pollingTimer.Change(0, PollingInterval)
    End Sub

    Public Sub StopPolling()
        PollingStatus = PollingStatusEnum.NotPolling
        _pollingTimer.Change(Timeout.Infinite, Timeout.Infinite)
    End Sub

    Private Sub UpdatePollingInterval()
        ' Restarts the timer with the new period only while actively polling on a live connection;
        ' otherwise the next StartPolling picks it up.
        If _con.Status = ConnectionState.Connected AndAlso PollingStatus = PollingStatusEnum.Polling Then
            _pollingTimer.Change(0, _pollingInterval)
        End If
    End Sub

    Private Sub Poll(state As Object)
        Try
            ' Skips this tick while requests are still pending, so polls do not pile up on a slow
            ' connection.
            If _con Is Nothing OrElse _con.IsBusy() Then Return
            _requestToSend = _pollMethod.Invoke()
            For Each request As String In _requestToSend
                _con.IssueRequest(request)
            Next
        Catch ex As Exception
            ' A later Status change to Connected restarts polling, because StartPolling returns
            ' early only for Polling.
            PollingStatus = PollingStatusEnum.Aborted
            _pollingTimer.Change(Timeout.Infinite, Timeout.Infinite)
        End Try
    End Sub

    Private Sub HandleConnectionPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "Status" Then
            TogglePolling()
        End If
    End Sub

    Private Sub TogglePolling()
        If _con.Status = ConnectionState.Connected Then
            StartPolling()
        Else
            StopPolling()
        End If
    End Sub


End Class
