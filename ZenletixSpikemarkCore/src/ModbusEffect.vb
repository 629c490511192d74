#Region " Imports "

Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore.ModbusEffectStates

#End Region

''' <summary>
''' An effect driven by writing one coil of a Modbus TCP device per cue. Commands and connection
''' events are passed to the current ModbusEffectState, which decides what each of them does in
''' the present operating state. While simulating, a SimConnectionModbus answers every write.
''' </summary>
Public Class ModbusEffect

    Inherits Stagehand

    ''' <summary>
    ''' Each state is built once in InitStates and reused, so states are compared by reference.
    ''' </summary>
    Public States As New Dictionary(Of ModbusEffectState.StateEnum, ModbusEffectState)
    Private _state As ModbusEffectState
    Private _unitId As Integer = 1
    Private ReadOnly _hardwareInfo As New StagehandHardware.NoHardwareInfo(Me)

    Public Sub New(ByVal id As Guid)
        Me.New()
        _guid = id
    End Sub

    ''' <summary>
    ''' InitStates has to run before the first state is looked up. The effect starts
    ''' Disconnected and follows the connection's Status from then on.
    ''' </summary>
    Public Sub New()
        MyBase.New("Modbus Effect", New ConnectionModbus)
        InitStates()
        _state = States(ModbusEffectState.StateEnum.Disconnected)
    End Sub

    Public Overrides ReadOnly Property StagehandType As StagehandTypes
        Get
            Return StagehandTypes.Modbus
        End Get
    End Property

    Public Property State As ModbusEffectState
        Get
            Return _state
        End Get
        Set(ByVal value As ModbusEffectState)
            If value IsNot _state Then
                _state = value
                NotifyPropertyChanged("State")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The Modbus unit (slave) the coil writes are addressed to.
    ''' </summary>
    Public Property UnitId As Integer
        Get
            Return _unitId
        End Get
        Set(ByVal value As Integer)
            If value <> _unitId Then
                _unitId = value
                NotifyPropertyChanged("UnitId")
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public ReadOnly Property IsInactive As Boolean
        Get
            Return State Is States(ModbusEffectState.StateEnum.Inactive)
        End Get
    End Property

    ''' <summary>
    ''' Worked out from the current state. The setter only asks the state to switch.
    ''' </summary>
    Public Overrides Property Active As Boolean
        Get
            Return Not IsInactive
        End Get
        Set(ByVal value As Boolean)
            If value <> Active Then
                If value Then
                    State.SetActive()
                Else
                    State.SetInactive()
                End If
                NotifyPropertyChanged("Active")
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Overrides Property HardwareInfo As StagehandHardware.StagehandHardwareInfo
        Get
            Return _hardwareInfo
        End Get
        Set(ByVal value As StagehandHardware.StagehandHardwareInfo)
        End Set
    End Property

    ''' <summary>
    ''' Swaps between a real ConnectionModbus and a SimConnectionModbus; the address, port,
    ''' timeout and auto-reconnect setting go over to the new connection. The simulated connection
    ''' is up at once; the real one starts disconnected.
    ''' </summary>
    Public Overrides Property IsSimulating As Boolean
        Get
            Return _isSimulating
        End Get
        Set(ByVal value As Boolean)
            If value <> _isSimulating Then
                _isSimulating = value

                Dim oldConnection As IConnection = Connection
                Dim newConnection As ConnectionModbus
                If _isSimulating Then
                    newConnection = New Simulation.Connection.SimConnectionModbus
                Else
                    newConnection = New ConnectionModbus
                End If
                oldConnection.Disconnect()
                newConnection.CopyFrom(oldConnection)
                Connection = newConnection
                NotifyPropertyChanged("IsSimulating")
                If _isSimulating Then
                    Connection.Connect()
                Else
                    State.NetworkClosed()
                End If
            End If
        End Set
    End Property

    Public Overrides Sub LoadMovement(ByVal move As Movements.Movement)
        State.LoadMovement(move)
    End Sub

    Public Overrides Sub UnloadMovement(ByVal move As Movements.Movement)
        State.UnLoadMovement(move)
    End Sub

    ''' <summary>
    ''' Only the movement that is currently loaded can be run.
    ''' </summary>
    Public Overrides Sub RunMovement(ByVal move As Movements.Movement)
        If move Is CurrentMovement Then
            State.BeginRunMovement()
        Else
            ActivityLog.LogError(Me, "Tried to run a movement that wasn't loaded.")
        End If
    End Sub

    Public Overrides Sub SoftStop()
        State.SoftStop()
    End Sub

    ''' <summary>
    ''' Without copyIpAddress the copy gets " - Copy" added to its name and keeps its own address.
    ''' The unit id and the connection's port and timeout are always copied.
    ''' </summary>
    Public Overrides Sub CopyFrom(ByVal stagehandToCopy As Stagehand, Optional ByVal copyIpAddress As Boolean = False)
        Dim effectToCopy As ModbusEffect = TryCast(stagehandToCopy, ModbusEffect)
        If effectToCopy IsNot Nothing Then
            Me.Name = effectToCopy.Name
            If copyIpAddress = False Then
                Me.Name = String.Format("{0} - Copy", Me.Name)
            End If
            Me.UnitId = effectToCopy.UnitId
            Dim conn As ConnectionModbus = CType(Connection, ConnectionModbus)
            Dim connToCopy As ConnectionModbus = CType(effectToCopy.Connection, ConnectionModbus)
            conn.IsAutoReconnect = connToCopy.IsAutoReconnect
            conn.Port = connToCopy.Port
            conn.TimeoutMS = connToCopy.TimeoutMS
            If copyIpAddress Then
                conn.Address = connToCopy.Address
            End If
        End If
    End Sub

    Public Overrides Function ToString() As String
        Return "Modbus Effect: " & Me.Name
    End Function

    Private Sub InitStates()
        States.Add(ModbusEffectState.StateEnum.Disconnected, New Disconnected(Me))
        States.Add(ModbusEffectState.StateEnum.Idle, New Idle(Me))
        States.Add(ModbusEffectState.StateEnum.Complete, New Complete(Me))
        States.Add(ModbusEffectState.StateEnum.MovementLoaded, New MovementLoaded(Me))
        States.Add(ModbusEffectState.StateEnum.Running, New Running(Me))
        States.Add(ModbusEffectState.StateEnum.Faulted, New Faulted(Me))
        States.Add(ModbusEffectState.StateEnum.Inactive, New Inactive(Me))
    End Sub

    Protected Overrides Sub AttachToConnection(ByVal newConnection As IConnection)
        Dim modbusConnection As ConnectionModbus = TryCast(newConnection, ConnectionModbus)
        If modbusConnection IsNot Nothing Then
            AddHandler modbusConnection.ModbusResponse, AddressOf HandleModbusResponse
        End If
    End Sub

    Protected Overrides Sub DetachFromConnection(ByVal oldConnection As IConnection)
        Dim modbusConnection As ConnectionModbus = TryCast(oldConnection, ConnectionModbus)
        If modbusConnection IsNot Nothing Then
            RemoveHandler modbusConnection.ModbusResponse, AddressOf HandleModbusResponse
        End If
    End Sub

    ''' <summary>
    ''' A written coil finishes the running movement; an error reply faults the effect.
    ''' </summary>
    Private Sub HandleModbusResponse(ByVal sender As Object, ByVal response As ModbusRequest)
        If response.Response = ModbusRequest.ResponseCode.OK Then
            State.EndRunMovement()
        Else
            State.ModbusError()
        End If
    End Sub

    Protected Overrides Sub OnNetworkStateChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        If sender Is Connection AndAlso e.PropertyName = "Status" Then
            Select Case CType(Connection, ConnectionModbus).Status
                Case ConnectionState.Connected
                    State.NetworkConnected()
                    ActivityLog.LogInfo(Me, "Established network connection.")
                Case ConnectionState.Disconnected
                    State.NetworkClosed()
                    ActivityLog.LogInfo(Me, "Closed network connection.")
            End Select
            NotifyPropertyChanged("StagehandConnectionStateChanged")
        End If
    End Sub

    ''' <summary>
    ''' Modbus replies arrive through ConnectionModbus.ModbusResponse, not as text.
    ''' </summary>
    Protected Overrides Sub ParseNetworkResponse(ByVal sourceConnection As IConnection, ByVal response As String)
    End Sub

End Class
