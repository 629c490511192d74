Namespace Simulation.Connection
Public Class Connection
    Implements IConnection

    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Public Event ResponseReceived(ByVal sender As Object, ByVal response As String) Implements IConnection.ResponseReceived

    Private _address As String
    Public Property Address As String Implements IConnection.Address
        Get
            Return _address
        End Get
        Set(ByVal value As String)
            ' Assigning the current value returns early, so listeners see PropertyChanged only on
            ' a real change. PollingInterval and IsAutoReconnect follow the same rule.
            If value = _address Then
                Return
            End If
            _address = value
            NotifyPropertyChanged("Address")
        End Set
    End Property

    Private _status As ConnectionState = ConnectionState.Disconnected
    Public ReadOnly Property Status As ConnectionState Implements IConnection.Status
        Get
            Return _status
        End Get
    End Property

    ''' <summary>
    ''' Unlike the public setters, this notifies even when the status is unchanged, so calling
    ''' Connect twice raises two Status notifications.
    ''' </summary>
    Private Sub SetStatus(ByVal newStatus As ConnectionState)
        _status = newStatus
        NotifyPropertyChanged("Status")
    End Sub

    ''' <summary>
    ''' Starts at 125. The setter accepts any Integer without a range check, including zero and
    ''' negative values.
    ''' </summary>
    Private _pollingInterval As Integer = 125
    Public Property PollingInterval As Integer Implements IConnection.PollingInterval
        Get
            Return _pollingInterval
        End Get
        Set(ByVal value As Integer)
            If value = _pollingInterval Then
                Return
            End If
            _pollingInterval = value
            NotifyPropertyChanged("PollingInterval")
        End Set
    End Property

    Private _isAutoReconnect As Boolean
    Public Property IsAutoReconnect As Boolean Implements IConnection.IsAutoReconnect
        Get
            Return _isAutoReconnect
        End Get
        Set(ByVal value As Boolean)
            If value = _isAutoReconnect Then
                Return
            End If
            _isAutoReconnect = value
            NotifyPropertyChanged("IsAutoReconnect")
        End Set
    End Property

    Public Sub Disconnect() Implements IConnection.Disconnect
        SetStatus(ConnectionState.Disconnected)
    End Sub

    Public Sub Connect() Implements IConnection.Connect
        SetStatus(ConnectionState.Connected)
    End Sub

    ''' <summary>
    ''' Requests issued here are discarded and produce no reply. ResponseReceived fires only through
    ''' ReceiveResponse.
    ''' </summary>
    Public Sub IssueRequest(request As String) Implements IConnection.IssueRequest

    End Sub

    Private _pollingRequests As New List(Of String)
    ''' <summary>
    ''' There is no duplicate check, so adding the same request twice stores it twice.
    ''' </summary>
    Public Sub AddPollingRequest(request As String) Implements IConnection.AddPollingRequest
        _pollingRequests.Add(request)
    End Sub

    Public ReadOnly Property PollingRequests As List(Of String) Implements IConnection.PollingRequests
        Get
            ' ToList returns a new list, so adding to or clearing the returned list leaves the
            ' stored requests unchanged. Callers must use AddPollingRequest instead.
            Return _pollingRequests.ToList()
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return "Simulator Address " & Address
    End Function

    Private Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
    End Sub

    'Simulated Methods
    Public Sub ReceiveResponse(response As String)
        RaiseEvent ResponseReceived(Me, response)
    End Sub
End Class
End Namespace
