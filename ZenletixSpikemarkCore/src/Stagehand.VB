Imports ZENLETIX.Logging


'=============================================================
' Class Stagehand
'
' This class represents a single physical stagehand
' which may consist of a group of motors, a single motor, or a simulated
' stagehand.  It can contain some number of spikes, or movements, and
' manages the connection to the underlying device.
'=============================================================
Public MustInherit Class Stagehand
    Inherits PersistableComponent

    Public Enum StagehandTypes
        MotorGroup = 0
        Motor
        Fx
        OSCMessenger
        UDPMessenger
        Modbus
    End Enum

    Public Const REV_DIRECTION As Integer = 0
    Public Const FWD_DIRECTION As Integer = 1
    Public Const STOP_DIRECTION As Integer = -1

    Public Enum SwitchState
        Clear
        Activated
        Unknown
    End Enum

#Region " Public Properties "

    Public MustOverride ReadOnly Property StagehandType() As StagehandTypes

#End Region

    Protected _connection As IConnection

    Protected _name As String

    Protected _guid As Guid

    Protected _spikes As ObjectModel.ObservableCollection(Of Spikes.Spike)

    Protected _movements As MovementCollection

    Protected _isSimulating As Boolean = False

    Protected _firmwareVersion As Integer

#Region " Constructors "

    Public Sub New()
        Me.New("Stagehand " & counter)
    End Sub

    Public Sub New(ByVal name As String)
        Me.New(name, New Connection)
    End Sub

    Public Sub New(ByVal name As String, ByVal newConnection As IConnection)
        Connection = newConnection
        _name = name
        _guid = Guid.NewGuid()
        _spikes = New ObjectModel.ObservableCollection(Of Spikes.Spike)
        _movements = New MovementCollection

        AddHandler _spikes.CollectionChanged, AddressOf SpikesCollectionChanged

        counter += 1
    End Sub

    Protected Shared counter = 1

#End Region

#Region " Dirty Handling Functions "

    Protected pk As StagehandHardware.StagehandHardwareInfo

    Public Property HasChildren As Boolean = False


    Protected Sub SpikesCollectionChanged(ByVal sender As Object, ByVal e As Collections.Specialized.NotifyCollectionChangedEventArgs)
        IsDirty = True

        If e.Action = Collections.Specialized.NotifyCollectionChangedAction.Add Then
            For Each obj As Object In e.NewItems
                Dim item As Spikes.Spike = TryCast(obj, Spikes.Spike)
                If item IsNot Nothing Then
                    AddHandler item.IsDirtyChanged, AddressOf SpikeIsDirtyChanged
                End If
            Next
        End If

        If e.Action = Collections.Specialized.NotifyCollectionChangedAction.Remove Then
            For Each obj As Object In e.OldItems
                Dim item As Spikes.Spike = TryCast(obj, Spikes.Spike)
                If item IsNot Nothing Then
                    RemoveHandler item.IsDirtyChanged, AddressOf SpikeIsDirtyChanged
                End If
            Next
        End If
    End Sub

    Protected Sub SpikeIsDirtyChanged(ByVal sender As IPersistable)
        If sender.IsDirty Then
            Me.IsDirty = True
        End If
    End Sub

    Public Overridable Sub CopyFrom(ByVal stagehandToCopy As Stagehand, Optional ByVal copyIpAddress As Boolean = False)

    End Sub

#End Region

#Region " Properties "

    Public Property Connection() As IConnection
        Get
            Return _connection
        End Get
        Protected Set(ByVal value As IConnection)
            If value Is _connection Then Return

            If _connection IsNot Nothing Then
                RemoveHandler Connection.PropertyChanged, AddressOf OnNetworkStateChanged
                RemoveHandler Connection.ResponseReceived, AddressOf ParseNetworkResponse
                RemoveHandler Connection.IsDirtyChanged, AddressOf ConnectionIsDirty
                DetachFromConnection(Connection)
            End If

            _connection = value
            AddHandler Connection.PropertyChanged, AddressOf OnNetworkStateChanged
            AddHandler Connection.ResponseReceived, AddressOf ParseNetworkResponse
            AddHandler Connection.IsDirtyChanged, AddressOf ConnectionIsDirty
            AttachToConnection(Connection)

            NotifyPropertyChanged("Connection")
        End Set
    End Property

    ''' <summary>
    ''' Allows detaching from the connection without needing to overload property settings.
    ''' </summary>
    ''' <param name="oldConnection"></param>
    ''' <remarks></remarks>
    Protected Overridable Sub DetachFromConnection(ByVal oldConnection As IConnection)
    End Sub

    ''' <summary>
    ''' Allows attaching to the connection without having to overload property settings.
    ''' </summary>
    ''' <param name="newConnection"></param>
    ''' <remarks></remarks>
    Protected Overridable Sub AttachToConnection(ByVal newConnection As IConnection)

    End Sub

    Private Sub ConnectionIsDirty(ByVal sender As IPersistable)
        If sender.IsDirty Then
            Me.IsDirty = True
        End If
    End Sub

    Protected MustOverride Sub OnNetworkStateChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)

    Public Property Name() As String
        Get
            Return GetName()
        End Get
        Set(ByVal value As String)
            ActivityLog.LogTrace("Stagehand", String.Format("Name changed from {0} to {1}", _name, value))
            _name = value
            NotifyPropertyChanged("Name")
            IsDirty = True

            Me.NameChanged()
        End Set
    End Property

    Protected Overridable Sub NameChanged()

    End Sub

    Protected _isSelected As Boolean = False
    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(ByVal value As Boolean)
            If _isSelected <> value Then
                _isSelected = value
                NotifyPropertyChanged("IsSelected")
            End If
        End Set
    End Property

    Public ReadOnly Property ID() As Guid
        Get
            Return _guid
        End Get
    End Property

    Public Overridable ReadOnly Property Spikes() As ObjectModel.ObservableCollection(Of Spikes.Spike)
        Get
            Return _spikes
        End Get
    End Property

    Public ReadOnly Property Movements() As MovementCollection
        Get
            Return _movements
        End Get
    End Property

    Protected _currentMovement As Movements.Movement
    Public Overridable Property CurrentMovement As Movements.Movement
        Get
            Return _currentMovement
        End Get
        Set(ByVal value As Movements.Movement)
            If value IsNot _currentMovement Then
                _currentMovement = value
                NotifyPropertyChanged("CurrentMovement")
            End If
        End Set
    End Property

    Protected _pendingMovement As Movements.Movement
    Public Overridable Property PendingMovement As Movements.Movement
        Get
            Return _pendingMovement
        End Get
        Set(ByVal value As Movements.Movement)
            If value IsNot _pendingMovement Then
                _pendingMovement = value
                NotifyPropertyChanged("PendingMovement")
            End If
        End Set
    End Property

    Protected _loadedMovement As Movements.Movement
    Public Overridable Property LoadedMovement As Movements.Movement
        Get
            Return _loadedMovement
        End Get
        Set(ByVal value As Movements.Movement)
            If value IsNot _loadedMovement Then
                _loadedMovement = value
                NotifyPropertyChanged("LoadedMovement")
            End If
        End Set
    End Property

    Private _EnableOppSent As Boolean
    Public Overridable Property EnableOppSent As Boolean
        Get
            Return _EnableOppSent
        End Get
        Set(ByVal value As Boolean)
            _EnableOppSent = value
        End Set
    End Property

    Public Overridable Sub LoadMovement(ByVal move As Movements.Movement)

    End Sub

    Public Overridable Sub UnloadMovement(ByVal move As Movements.Movement)

    End Sub

    Public Overridable Sub RunMovement(ByVal move As Movements.Movement)

    End Sub

    Public Overridable Sub SoftStop()

    End Sub

    Public Overridable Sub CAT1Stop()

    End Sub

    Public Overridable Sub Reset()

    End Sub

    Public Overridable ReadOnly Property IsFaulted() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property IsRunning() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property IsComplete() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property IsLoaded() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property IsIdle() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable Property Active() As Boolean
        Get
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Public Overridable Property IsSimulating() As Boolean
        Get
            Return _isSimulating
        End Get
        Set(ByVal value As Boolean)
            If value <> _isSimulating Then
                _isSimulating = value

                Dim oldConnection As IConnection = Connection

                If _isSimulating Then
                    Connection = New Simulation.Connection.SimConnection
                Else
                    Connection = New Connection
                End If

                oldConnection.Disconnect()
                Connection.CopyFrom(oldConnection)
                NotifyPropertyChanged("IsSimulating")
            End If
        End Set
    End Property

    Public Overridable Property HardwareInfo() As StagehandHardware.StagehandHardwareInfo
        Get
            Throw New NotImplementedException
        End Get
        Set(value As StagehandHardware.StagehandHardwareInfo)
            Throw New NotImplementedException
        End Set
    End Property


#Region "Motors"

    Public Overridable Function HasMotors() As Boolean
        Return False
    End Function

    Public Overridable Property Motors As ObjectModel.ObservableCollection(Of Motor)
        Get
            Throw New NotImplementedException
        End Get
        Set(value As ObjectModel.ObservableCollection(Of Motor))
            Throw New NotImplementedException
        End Set
    End Property

#End Region

#End Region

    Private _fwdLabel As String = "Forward"
    Public Overridable Property FwdLabel() As String
        Get
            Return _fwdLabel
        End Get
        Set(ByVal value As String)
            If value <> _fwdLabel Then
                _fwdLabel = value
                NotifyPropertyChanged("FwdLabel")
                IsDirty = True
            End If
        End Set
    End Property

    Private _revLabel As String = "Reverse"
    Public Overridable Property RevLabel() As String
        Get
            Return _revLabel
        End Get
        Set(ByVal value As String)
            If value <> _revLabel Then
                _revLabel = value
                NotifyPropertyChanged("RevLabel")
                IsDirty = True
            End If
        End Set
    End Property

    Protected MustOverride Sub ParseNetworkResponse(connection As IConnection, response As String)

    Public Overridable Function GetName() As String
        Return _name
    End Function

End Class
