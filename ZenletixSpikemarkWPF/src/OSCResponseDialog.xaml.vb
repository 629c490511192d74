' Lets the user start and stop listening for incoming OSC messages and inspect any received
' message. The window owns one OSCReceiver and is its own data context. The listen button toggles
' the receiver's connection, and closing the window disconnects it. A port-in-use event from the
' connection shows a warning, which is hidden again at the next toggle. Picking a row in the list
' wraps that message in a DisplayMessage and raises a change notice so the detail bindings
' refresh.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports Zenletix.SpikemarkCore.OpenSoundControl
Imports Zenletix.SpikemarkCore

Public Class OSCResponseDialog
    Inherits Window
    Implements INotifyPropertyChanged

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.OSCReceiver = New OSCReceiver
        AddHandler OSCReceiver.Connection.PortInUse, AddressOf HandlPortInUse
        ' A placeholder message with address "/" gives the detail bindings a value before anything
        ' is selected.
        SelectedMessage = New DisplayMessage(New Message("/"))
        DataContext = Me
    End Sub

    Public Property OSCReceiver As OSCReceiver

    Private _selectedMessage As DisplayMessage
    Public Property SelectedMessage As DisplayMessage
        Get
            Return _selectedMessage
        End Get
        Set(ByVal value As DisplayMessage)
            _selectedMessage = value
            ' The detail fields bind through DataContext = Me, so they only update when this
            ' notice is raised.
            NotifyPropertyChanged("SelectedMessage")
        End Set
    End Property

    Private Sub ListView_ItemClick(sender As Object, e As SelectionChangedEventArgs)
        Dim index As Object
        index = sender.SelectedIndex
        ' The selector reports -1 when its selection is cleared, so the current detail view is
        ' kept.
        If index < 0 Then Return
        If index > OSCReceiver.MessageList.Count Then Return
        SelectedMessage = New DisplayMessage(OSCReceiver.MessageList(CInt(index)))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Protected Overridable Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private Sub HandlPortInUse()
        ' Makes the Warning Text Visible.
        portErro.Visibility = System.Windows.Visibility.Visible

    End Sub

    ''' <summary>
    ''' Disconnects when the window closes, so the receiver does not keep its connection after the
    ''' dialog is gone.
    ''' </summary>
    Private Sub OSCResponse_OnClosing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        OSCReceiver.Connection.Disconnect()
    End Sub

    Private Sub btnListen_click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The warning is hidden on both paths, so a stale port warning is cleared before the state
        ' changes.
        If OSCReceiver.Connection.IsConnected Then
            'Set Warning Text to Invisible
            portErro.Visibility = System.Windows.Visibility.Hidden
            OSCReceiver.Connection.Disconnect()
        Else
            'Set Warning Text to Invisible
            portErro.Visibility = System.Windows.Visibility.Hidden
            OSCReceiver.Connection.Connect()
        End If

    End Sub
End Class

''' <summary>
''' A read-only wrapper that exposes a received Message's address, argument count and arguments to
''' the dialog's bindings.
''' </summary>
Public Class DisplayMessage

    Public Sub New(ByVal msg As Message)
        _msg = msg
    End Sub

    Private _msg As Message


    Public ReadOnly Property Address As String
        Get
            Return _msg.Address.StripNull
        End Get
    End Property
    Public ReadOnly Property NumberOfArguments As Integer
        Get
            Return _msg.NumberOfArguments
        End Get
    End Property
    Public ReadOnly Property Arguments As ArrayList
        Get
            Return _msg.Arguments
        End Get
    End Property

End Class
