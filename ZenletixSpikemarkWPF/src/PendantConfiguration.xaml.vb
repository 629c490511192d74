' Lets the user enable or disable the shared web server for one show and watch its status. Most of
' the window binds to WebServer.Instance, but the status field binds to the window itself. The
' server's ServerStatus changes are relayed as PendantStatus changes, and that handler is detached
' when the window closes so the singleton keeps no reference to it. Enabling does nothing without
' a show; otherwise the show is handed to the server before it starts.
Imports System.ComponentModel
Imports System.Windows
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWeb

''' <summary>
''' Interaction logic for PendantConfiguration.xaml
''' </summary>
Partial Public Class PendantConfiguration
    Implements INotifyPropertyChanged

    Public Sub New(ByVal show As Show)

        ' This call is required by the designer.
        InitializeComponent()

        DataContext = WebServer.Instance
        ' This overrides the inherited context so PendantStatus resolves on the window, not on the
        ' server.
        PendantStatusField.DataContext = Me

        ' Add any initialization after the InitializeComponent() call.
        Me.MyShow = show

        AddHandler WebServer.Instance.PropertyChanged, AddressOf HandleWebServerPropertyChanged
        AddHandler Me.Closed, Sub(s, ev) RemoveHandler WebServer.Instance.PropertyChanged, AddressOf HandleWebServerPropertyChanged
    End Sub

    Private Sub HandleWebServerPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Relays the change so the status text re-reads PendantStatus.
        If e.PropertyName = "ServerStatus" Then NotifyPropertyChanged("PendantStatus")
    End Sub

    Private _MyShow As Show
    Public Property MyShow As Show
        Get
            Return _MyShow
        End Get
        Set(ByVal value As Show)
            _MyShow = value
        End Set
    End Property


    Public ReadOnly Property PendantStatus As String
        Get
            If WebServer.Instance.ServerStatus = WebServer.ServerStates.Enabled Then Return "Enabled"
            If WebServer.Instance.ServerStatus = WebServer.ServerStates.starting Then Return "Starting..."
            ' Any state other than Enabled or starting reads as "Disabled".
            Return "Disabled"
        End Get
    End Property

    Private Sub BtnClose_OnClick(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    Private Sub BtnDisable_OnClick(sender As Object, e As RoutedEventArgs)
        ' The server is only stopped when its Pendant reports Enabled.
        If WebServer.Instance.Pendant.Enabled Then WebServer.Instance.StopServer()
    End Sub

    Private Sub BtnEnable_OnClick(sender As Object, e As RoutedEventArgs)
        If MyShow IsNot Nothing Then
            ' WebShow is assigned first so the server starts with this show.
            WebServer.Instance.WebShow = Me.MyShow
            WebServer.Instance.StartServer()
        End If
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

End Class
