' Collects incoming OSC messages into a bindable list. The ReceiveConnection raises
' OSCMessageReceived with the raw bytes, and HandleNewOSCMessage turns them into a timestamped
' Message. The message is added under a lock shared with WPF collection synchronization, so UI
' readers and the receive thread never touch the list at once.
Imports Zenletix.SpikemarkCore.OpenSoundControl
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Public Class OSCReceiver
    Inherits PersistableComponent

    Private ReadOnly _messageListLock As New Object

    Private _messageList As ObservableCollection(Of Message)

    Public Sub New()
        MessageList = New ObservableCollection(Of Message)
        'We do this because the ObservableCollection was creating listener errors in the AVI
        System.Windows.Data.BindingOperations.EnableCollectionSynchronization(_messageList, _messageListLock)
        ' Text is the enum's default, so this assignment counts as a change and raises a
        ' notification.
        DecodingFormat = DecodedFormat.JSON
        ' The connection listens on its default port but does not receive until Connect is called
        ' on it.
        _connection = New ReceiveConnection
        AddHandler _connection.OSCMessageReceived, New InputTriggers.IInputTriggerConnection.OSCMessageReceivedEventHandler(AddressOf HandleNewOSCMessage)
    End Sub

    Public Enum DecodedFormat
        Text
        JSON
        ByteArray
    End Enum

    Public Property MessageList As ObservableCollection(Of Message)
        Get
            Return _messageList
        End Get
        Set(value As ObservableCollection(Of Message))
            _messageList = value
            NotifyPropertyChanged("MessageList")
        End Set
    End Property

    Private _decodingFormat As DecodedFormat
    Public Property DecodingFormat As DecodedFormat
        Get
            Return _decodingFormat
        End Get
        Set(value As DecodedFormat)
            If value <> _decodingFormat Then
                _decodingFormat = value
                NotifyPropertyChanged("DecodingFormat")
            End If
        End Set
    End Property

    Private ReadOnly _connection As ReceiveConnection
    Public ReadOnly Property Connection As ReceiveConnection
        Get
            Return _connection
        End Get
    End Property

    Private Sub HandleNewOSCMessage(msgBytes As Byte(), senderIp As String)
        Dim message = New Message(msgBytes, Date.Now)
        ' This must be the same lock object registered at construction, or bindings could read the
        ' list while it changes.
        SyncLock _messageListLock
            MessageList.Add(message)
        End SyncLock
    End Sub
End Class
