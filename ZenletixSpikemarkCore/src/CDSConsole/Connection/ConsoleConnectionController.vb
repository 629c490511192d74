' Holds the parts of a console connection (the connection itself, its provider, a poller, an
' auto-connect flag and a state object) as properties that raise a change notification only when
' the new value differs. The object properties compare by reference, so assigning the same
' instance twice raises nothing.
Namespace CDSConsole.Connection
	Public Class ConsoleConnectionState
		Public ReadOnly Controller As ConsoleConnectionController

		Protected Sub SwitchStateTo(newState As ConsoleConnectionStateType)

		End Sub

	End Class

	Public Class ConsoleConnectionController
		Inherits BaseComponent

		Private _connection As IConnection
		Private _connectionProvider As ConnectionProviderBase
		Private _autoConnect As Boolean
		Private _poller As ConnectionPoller
		Private _state As ConsoleConnectionState

		Public Property Connection() As IConnection
			Get
				Return Me._connection
			End Get
			Set(value As IConnection)
				If Me._connection IsNot value Then
					Me._connection = value
					Me.NotifyPropertyChanged()
				End If
			End Set
		End Property

		Public Property ConnectionProvider() As ConnectionProviderBase
			Get
				Return Me._connectionProvider
			End Get
			Set(value As ConnectionProviderBase)
				If Me._connectionProvider IsNot value Then
					Me._connectionProvider = value
					Me.NotifyPropertyChanged()
				End If
			End Set
		End Property

		Public Property AutoConnect() As Boolean
			Get
				Return Me._autoConnect
			End Get
			Set(value As Boolean)
				' AutoConnect compares by value, so setting True twice in a row raises only one
				' notification.
				If value <> Me._autoConnect Then
					Me._autoConnect = value
					Me.NotifyPropertyChanged()
				End If
			End Set
		End Property

		Public Property Poller() As ConnectionPoller
			Get
				Return Me._poller
			End Get
			Set(value As ConnectionPoller)
				If value IsNot Me._poller Then
					Me._poller = value
					Me.NotifyPropertyChanged()
				End If
			End Set
		End Property

		Public Property State() As ConsoleConnectionState
			Get
				Return Me._state
			End Get
			Set(newState As ConsoleConnectionState)
				' Changing State only stores the object and raises PropertyChanged; no other
				' member of this class reacts to it, so listeners must watch the notification.
				If newState IsNot Me._state Then
					Me._state = newState
					Me.NotifyPropertyChanged()
				End If
			End Set
		End Property
	End Class
End Namespace
