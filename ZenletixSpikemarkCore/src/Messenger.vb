Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.MessengerStates

''' <summary>
''' A stagehand that sends a text message over UDP as its cue. Every cue operation is delegated to
''' the current MessengerState. UDP has no session, so simulating changes nothing on the wire.
''' </summary>
Public Class Messenger
    Inherits Stagehand

    Public Sub New(ByVal id As Guid)
        ' Restores a persisted identity over the one set by the default construction.
        Me.New()
        _guid = id
    End Sub

    Public Sub New()
        MyBase.New("UDP Message", New ConnectionUDP())

        ' Must run before the first state assignment, which looks up States.
        InitStates()
        MessengerState = States(MessengerState.StateEnum.Idle)
    End Sub

    ''' <summary>
    ''' One shared instance per StateEnum value. States are compared by reference.
    ''' </summary>
    Public States As New Dictionary(Of MessengerState.StateEnum, MessengerState)

    Private _state As MessengerState

    Public Overrides ReadOnly Property StagehandType As StagehandTypes
        Get
            Return StagehandTypes.UDPMessenger
        End Get
    End Property

    Public Overrides Property IsSimulating As Boolean
        Get
            Return _isSimulating
        End Get
        Set(ByVal value As Boolean)
            If value <> _isSimulating Then
                _isSimulating = value
                Me.NotifyPropertyChanged("IsSimulating")
            End If
        End Set
    End Property

    Public Property MessengerState As MessengerState
        Get
            Return _state
        End Get
        Set(ByVal value As MessengerState)
            If value IsNot _state Then
                _state = value
                NotifyPropertyChanged("MessengerState")
            End If
        End Set
    End Property

    Private ReadOnly _hardwareInfo As New StagehandHardware.NoHardwareInfo(Me)

    Public Overrides Property HardwareInfo As StagehandHardware.StagehandHardwareInfo
        Get
            Return _hardwareInfo
        End Get
        Set(ByVal value As StagehandHardware.StagehandHardwareInfo)
        End Set
    End Property

    ''' <summary>
    ''' Derived from the current state: every state except Inactive counts as active.
    ''' </summary>
    Public Overrides Property Active As Boolean
        Get
            Return Not (MessengerState Is States(MessengerState.StateEnum.Inactive))
        End Get
        Set(ByVal value As Boolean)
            If value <> Active Then
                If value Then
                    MessengerState.SetActive()
                Else
                    MessengerState.SetInactive()
                End If
                NotifyPropertyChanged("Active")
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Overrides Sub LoadMovement(ByVal move As Movement)
        MessengerState.LoadMovement(move)
    End Sub

    Public Overrides Sub RunMovement(ByVal move As Movement)
        MessengerState.RunMovement(move)
    End Sub

    Public Overrides Sub UnloadMovement(ByVal move As Movement)
        MessengerState.UnloadMovement(move)
    End Sub

    Public Overrides Sub SoftStop()
        MessengerState.SoftStop()
    End Sub

    Public Overrides Function ToString() As String
        Return "UDP Messenger: " & Name
    End Function

    ''' <summary>
    ''' Without copyIpAddress, " - Copy" is appended to the source's name and the address stays
    ''' this messenger's own. The port is always copied.
    ''' </summary>
    Public Overrides Sub CopyFrom(ByVal stagehandToCopy As Stagehand, Optional ByVal copyIpAddress As Boolean = False)
        Dim messengerToCopy As Messenger = TryCast(stagehandToCopy, Messenger)
        If messengerToCopy IsNot Nothing Then
            Name = messengerToCopy.Name
            If Not copyIpAddress Then
                Name = String.Format("{0} - Copy", Name)
            End If
            Dim udp As ConnectionUDP = CType(Connection, ConnectionUDP)
            udp.Port = CType(messengerToCopy.Connection, ConnectionUDP).Port
            If copyIpAddress Then
                udp.Address = messengerToCopy.Connection.Address
            End If
        End If
    End Sub

    Private Sub InitStates()
        States(MessengerState.StateEnum.Complete) = New Complete(Me)
        States(MessengerState.StateEnum.Idle) = New Idle(Me)
        States(MessengerState.StateEnum.Inactive) = New Inactive(Me)
        States(MessengerState.StateEnum.MovementLoaded) = New MovementLoaded(Me)
        States(MessengerState.StateEnum.Running) = New Running(Me)
    End Sub

    ''' <summary>
    ''' A UDP connection has no session, so there is nothing to follow.
    ''' </summary>
    Protected Overrides Sub OnNetworkStateChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
    End Sub

    ''' <summary>
    ''' No reply changes a messenger's state.
    ''' </summary>
    Protected Overrides Sub ParseNetworkResponse(ByVal sourceConnection As IConnection, ByVal response As String)
    End Sub

End Class
