Imports System.Threading

''' <summary>
''' A watchdog class that can be "kicked" periodically to keep it from calling back the watchdogAlertFunction.  If it is not kicked before the timeout period expires, then it calls back the watchdogAlertFunction to notify the subscriber
''' that it is not responding.  Very useful in network communications to ensure that media servers are still responding (rather than silently bailing out).
'''
''' It can use two different timeouts: a short timeout period (FastTimeoutMS) and a longer timeout period (SlowTimeoutMS).  CurrentTimeoutMS starts at the longer
''' timeout period (SlowTimeoutMS).
''' </summary>
Public Class ConnectionWatchdog
	''' <summary>
	''' Raised from the System.Threading.Timer callback, so handlers run on a thread-pool
	''' thread, not the UI thread.
	''' </summary>
	Public Event WatchdogTimeout(sender As ConnectionWatchdog, conn As IConnection)
	Private _timer As Timer
	Private ReadOnly _timerLock As New Object()
	Private _timerToken As Object
	Private _kicked As Boolean
	Private _currentTimeoutMS As Integer
	''' <summary>
	''' With the defaults, the constructor starts CurrentTimeoutMS at 3000 ms, so the timer
	''' ticks every 3000 ms.
	''' </summary>
	Public Const WATCHDOG_FAST_TIMEOUT As Integer = 300
	Public Const WATCHDOG_SLOW_TIMEOUT As Integer = 3000
	Private _responseReceivedHandler As IConnection.ResponseReceivedEventHandler

	Public Sub New(ByVal conn As IConnection)
		Me.New(conn, WATCHDOG_FAST_TIMEOUT, WATCHDOG_SLOW_TIMEOUT)
	End Sub

	''' <summary>
	''' Constructs a new watchdog timer bound to a specific connection
	''' </summary>
	''' <param name="conn"></param>
	''' <param name="fastTimeoutMS"></param>
	''' <param name="slowTimeoutMS"></param>
	''' <remarks></remarks>
	Public Sub New(ByVal conn As IConnection, ByVal fastTimeoutMS As Integer, ByVal slowTimeoutMS As Integer)
		Me._FastTimeoutMS = fastTimeoutMS
		Me._SlowTimeoutMS = slowTimeoutMS
		Me.CurrentTimeoutMS = Me.SlowTimeoutMS

		' Kept in a field so RemoveHandler can detach this same delegate instance. A new
		' lambda would not match the subscribed one.
		Me._responseReceivedHandler = Sub(a, s)
										  Me.Kick()
									  End Sub
		' Assigned last because the setter subscribes and may start the timer at once, which
		' needs the timeouts and handler already set.
		Me.Connection = conn
	End Sub

	Public Property Connection() As IConnection
		Get
			Return Me._connection
		End Get
		Set(value As IConnection)
			If value IsNot Me._connection Then
				' Stops the timer while unbinding, so the old connection cannot raise a
				' timeout after it is replaced.
				If Me._connection IsNot Nothing Then
					' unbind from the current connection
					RemoveHandler Me._connection.PropertyChanged, AddressOf Me.ConnectionPropertyChanged
					RemoveHandler Me._connection.ResponseReceived, Me._responseReceivedHandler
					Me.StopTimer()
				End If
				Me._connection = value
				If Me._connection IsNot Nothing Then
					AddHandler Me._connection.PropertyChanged, AddressOf Me.ConnectionPropertyChanged
					AddHandler Me._connection.ResponseReceived, Me._responseReceivedHandler
					' Clears any kick left from the previous connection before the status
					' check may start a fresh timer.
					Me.Kicked = False
					Me.CheckConnectionStatus()
				End If
			End If
		End Set
	End Property
	Private _connection As IConnection


	''' <summary>
	''' Gets a boolean indicating whether the watchdog timer has been kicked.
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property Kicked() As Boolean
		Get
			Return Me._kicked
		End Get
		Protected Set(ByVal Value As Boolean)
			Me._kicked = Value
		End Set
	End Property

	Public ReadOnly Property FastTimeoutMS() As Integer
		Get
			Return Me._FastTimeoutMS
		End Get
	End Property
	Private _FastTimeoutMS As Integer


	Public ReadOnly Property SlowTimeoutMS() As Integer
		Get
			Return Me._SlowTimeoutMS
		End Get
	End Property
	Private _SlowTimeoutMS As Integer


	Public Property CurrentTimeoutMS() As Integer
		Get
			Return Me._currentTimeoutMS
		End Get
		Protected Set(ByVal Value As Integer)
			Me._currentTimeoutMS = Value
		End Set
	End Property

	Public Property IsRunning() As Boolean
		Get
			Return Me._isRunning
		End Get
		Protected Set(ByVal Value As Boolean)
			Me._isRunning = Value
		End Set
	End Property
	Private _isRunning As Boolean

	''' <summary>
	''' Lets the watchdog timer know that you're still there...
	''' </summary>
	''' <remarks></remarks>
	Public Sub Kick()
		Me.Kicked = True
	End Sub

	''' <summary>
	''' Starts the watchdog timer.  The watchdog timer will be running until StopTimer is called.
	''' </summary>
	''' <remarks></remarks>
	Public Sub StartTimer()
		' Does nothing while a timer already exists. Due time and period both use
		' CurrentTimeoutMS, so a later change takes effect only on the next start.
		SyncLock Me._timerLock
			If Me._timer Is Nothing Then
				Me.IsRunning = True
				Me.Kicked = False
				Me._timerToken = New Object()
				Me._timer = New Timer(AddressOf Me.TimerEllapsed, Me._timerToken, Me.CurrentTimeoutMS, Me.CurrentTimeoutMS)
			End If
		End SyncLock

	End Sub

	''' <summary>
	''' Stops the watchdog timer.  It will ignore all kicks and no longer be active until StartTimer is called
	''' </summary>
	''' <remarks></remarks>
	Public Sub StopTimer()
		SyncLock Me._timerLock
			Me._timerToken = Nothing
			Me.StopTimerCore()
		End SyncLock
	End Sub

	Private Sub StopTimerCore()
		If Me._timer IsNot Nothing Then
			Try
				Me.IsRunning = False
				' Stopping further callbacks before Dispose. Any exception is swallowed so the
				' timer reference is always cleared.
				Me._timer.Change(Timeout.Infinite, Timeout.Infinite)
				Me._timer.Dispose()
			Catch ex As System.ObjectDisposedException
			Catch ex As Exception
			End Try
			Me._timer = Nothing
		End If
	End Sub

	Private Sub ConnectionPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
		If e.PropertyName = "Status" Then
			Me.CheckConnectionStatus()
		End If
	End Sub

	Private Sub CheckConnectionStatus()
		' Only the Connected status starts the timer. Other statuses leave a running timer to
		' run until it times out or the connection is replaced.
		If Me._connection.Status = ConnectionState.Connected Then
			Me.StartTimer()
		End If
	End Sub

	''' <summary>
	''' Each tick consumes one kick. With a 3000 ms period, a response just after the tick at 0
	''' is consumed at 3000 and the event fires at 6000. Silence therefore lasts one to two
	''' periods before the event.
	''' </summary>
	Private Sub TimerEllapsed(ByVal state As Object)
		Dim conn As IConnection
		SyncLock Me._timerLock
			If state Is Nothing OrElse state IsNot Me._timerToken Then
				Return
			End If
			If Me.Kicked Then
				Me.Kicked = False
				Return
			End If
			' The timer is stopped before the event is raised. After a timeout, the watchdog stays stopped
			' until StartTimer runs again, for example on a new Connected status.
			Me.StopTimer()
			conn = Me._connection
		End SyncLock

		RaiseEvent WatchdogTimeout(Me, conn)
	End Sub
End Class
