' Code-behind for a status panel that shows the connection state of the show's consolette link and
' of the pendant web server, with menu actions to configure, connect and disconnect each. The
' control is its own DataContext and raises PropertyChanged for its computed string and visibility
' properties whenever a source reports a relevant change. Setting MyShow moves the change
' subscriptions from the old show's network objects to the new one and refreshes all three derived
' properties. The web server singleton's subscription is attached at construction, re-attached on
' Loaded and detached on Unloaded.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWeb

Namespace Controls
''' <summary>
''' Interaction logic for ControlDevices.xaml
''' </summary>
Partial Public Class ControlDevices
	Implements INotifyPropertyChanged

	''' <summary>
	''' Events raised when a property changes
	''' </summary>
	Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

	''' <summary>
	''' Assigned only through MyShow's setter, which keeps the event handlers attached to the
	''' current show's objects.
	''' </summary>
	Private _myShow As Show
	Public Property ConsoleManagerVM() As ViewModels.ConsoleManagerVM

	Public Sub New()
		InitializeComponent()
		' Bindings in the XAML resolve against this control's own properties.
		DataContext = Me
		AddHandler WebServer.Instance.PropertyChanged, AddressOf HandleWebServerPropertyChanged
		AddHandler Loaded, AddressOf HandleControlLoaded
		AddHandler Unloaded, AddressOf HandleControlUnloaded
	End Sub

	Private Sub HandleControlLoaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
		' Removing before adding leaves exactly one subscription, whether the constructor's is
		' still attached or Unloaded has removed it. The pendant text is then refreshed, because
		' the server may have changed state while the control was unloaded.
		RemoveHandler WebServer.Instance.PropertyChanged, AddressOf HandleWebServerPropertyChanged
		AddHandler WebServer.Instance.PropertyChanged, AddressOf HandleWebServerPropertyChanged
		NotifyPropertyChanged("PendantStatusString")
	End Sub

	Private Sub HandleControlUnloaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
		' Detaching means the singleton's event no longer holds a reference to this control while
		' it is unloaded.
		RemoveHandler WebServer.Instance.PropertyChanged, AddressOf HandleWebServerPropertyChanged
	End Sub

	''' <summary>
	''' Gets the current status of the console connection
	''' </summary>
	Public ReadOnly Property ConsoletteStatusString() As [String]
		Get
			' Maps the connection state to display text. Having no show, or any state other than
			' Connecting or Connected, reads as Disconnected.
			If MyShow Is Nothing Then
				Return "Disconnected"
			End If
			If MyShow.ShowstopperNet.Connection.Status = Zenletix.SpikemarkCore.ConnectionState.Connecting Then
				Return "Connecting"
			End If
			If MyShow.ShowstopperNet.Connection.Status = Zenletix.SpikemarkCore.ConnectionState.Connected Then
				Return "Connected"
			End If
			Return "Disconnected"
		End Get
	End Property

	''' <summary>
	''' Gets the current status of the pendant
	''' </summary>
	Public ReadOnly Property PendantStatusString() As [String]
		Get
			' Pendant state comes from the web server singleton, yet with no show it reads
			' Disconnected whatever the server's state.
			If MyShow Is Nothing Then
				Return "Disconnected"
			End If
			If WebServer.Instance.ServerStatus = WebServer.ServerStates.Starting Then
				Return "Connecting"
			End If
			If WebServer.Instance.ServerStatus = WebServer.ServerStates.Enabled Then
				Return "Connected"
			End If
			Return "Disconnected"
		End Get
	End Property

	''' <summary>
	''' Returns a Visibility rather than a Boolean so the XAML can bind it straight to an element's
	''' Visibility; having no show also gives Collapsed.
	''' </summary>
	Public ReadOnly Property IsHTRMode() As Visibility
		Get
			If MyShow Is Nothing Then
				Return Visibility.Collapsed
			End If
			If MyShow.ShowstopperNet.IsHTR = True Then
				Return Visibility.Visible
			End If
			Return Visibility.Collapsed
		End Get
	End Property

	''' <summary>
	''' Gets and sets the current show
	''' </summary>
	Public Property MyShow() As Show
		Get
			Return _myShow
		End Get
		Set(ByVal value As Show)
			' Detaches from the outgoing show first, so its objects no longer raise notifications
			' into this control.
			If _myShow IsNot Nothing Then
				RemoveHandler _myShow.ShowstopperNet.Connection.PropertyChanged, AddressOf HandleShowstopperConsoletteConnectionPropertyChanged
			End If
			If _myShow IsNot Nothing Then
				RemoveHandler _myShow.ShowstopperNet.PropertyChanged, AddressOf HandleShowstopperConsolettePropertyChanged

			End If
			_myShow = value
			If _myShow IsNot Nothing Then
				AddHandler _myShow.ShowstopperNet.Connection.PropertyChanged, AddressOf HandleShowstopperConsoletteConnectionPropertyChanged
				AddHandler _myShow.ShowstopperNet.PropertyChanged, AddressOf HandleShowstopperConsolettePropertyChanged
			End If
			' All three derived properties depend on the show, so each is raised again after the
			' swap.
			NotifyPropertyChanged("ConsoletteStatusString")
			NotifyPropertyChanged("PendantStatusString")
			NotifyPropertyChanged("IsHTRMode")
		End Set
	End Property

	Private Sub HandleWebServerPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
		' Each handler filters by property name and maps one source property to its display
		' property: ServerStatus to PendantStatusString, IsHTR to IsHTRMode, Status to
		' ConsoletteStatusString.
		If e.PropertyName = "ServerStatus" Then
			NotifyPropertyChanged("PendantStatusString")
		End If
	End Sub

	Private Sub HandleShowstopperConsolettePropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
		If e.PropertyName = "IsHTR" Then
			NotifyPropertyChanged("IsHTRMode")
		End If
	End Sub

	Private Sub HandleShowstopperConsoletteConnectionPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
		If e.PropertyName = "Status" Then
			NotifyPropertyChanged("ConsoletteStatusString")
		End If
	End Sub

	Private Sub ConfigureConsoletteClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
		If MyShow Is Nothing Then
			Return
		End If
		' The modal settings dialog receives the show's network object and is centered on the
		' screen.
		Dim dialog As New Showstopper3SettingsDialog(MyShow.ShowstopperNet) With { _
			.WindowStartupLocation = WindowStartupLocation.CenterScreen _
		}

		dialog.ShowDialog()
	End Sub

	Private Sub ConsoletteConnectMenuClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
		If MyShow IsNot Nothing Then
			MyShow.ShowstopperNet.Connect()
		End If
	End Sub

	Private Sub ConsoletteDisconnectMenuClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
		If MyShow IsNot Nothing Then
			MyShow.ShowstopperNet.Disconnect()
		End If
	End Sub

	Private Sub ConfigurePendantClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
		' Runs without a show check, so Nothing reaches PendantConfiguration when no show is set.
		' The window is centered over the application's main window.
		Dim pendantDWindow = New PendantConfiguration(Me.MyShow) With { _
			.Owner = My.Application.MainWindow, _
			.WindowStartupLocation = WindowStartupLocation.CenterOwner _
		}
		pendantDWindow.ShowDialog()
	End Sub

	Private Sub PendantEnableMenuClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
		If Me.MyShow IsNot Nothing Then
			' The server is pointed at this control's show before it is started.
			WebServer.Instance.WebShow = Me.MyShow
			WebServer.Instance.StartServer()
		End If
	End Sub

	Private Sub PendantDisableMenuClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
		' Stops the server only when the pendant reports itself enabled; otherwise the click does
		' nothing.
		If WebServer.Instance.Pendant.Enabled = True Then
			WebServer.Instance.StopServer()
		End If
	End Sub

	''' <summary>
	''' Single raise point for every change notification. Names are passed as strings, so they must
	''' match the bound property names exactly.
	''' </summary>
	Private Sub NotifyPropertyChanged(ByVal propName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
	End Sub
End Class
End Namespace
