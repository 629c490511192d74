' Sends OSC messages, driven by a state machine whose state objects are built once and kept in
' States by enum value. The public movement calls only forward to the current state, and the
' states switch OSCMessengerState themselves as they work. A load goes from Idle to
' MovementLoaded, one run call passes through Running to Complete, and Active toggles between
' Inactive and Idle.
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.OSCMessengerStates
Imports Zenletix.SpikemarkCore.OpenSoundControl

Public Class OSCStagehand
    Inherits Stagehand

    ''' <summary>
    ''' Chains through the other constructors first, then overwrites the identifier with the given
    ''' one.
    ''' </summary>
    Public Sub New(ByVal id As Guid)
        Me.New()
        _guid = id
    End Sub

    Public Sub New()
        Me.New("OSC Message")
    End Sub

    Public Sub New(name As String)
        MyBase.New(name, New OSCStagehandConnection("192.168.10.240"))

        ' States must be filled before the current state is looked up on the next line. The
        ' dictionary itself already exists because field initializers run after the base
        ' constructor call.
        InitStates()
        OSCMessengerState = States(OSCMessengerState.StateEnum.Idle)
        LastLibrary = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "Spikemark", "OSC Libraries", "Spikemark.xml")
    End Sub

    ''' <summary>
    ''' Keyed by StateEnum. SetMessengerState looks states up here, so every enum value needs an
    ''' entry.
    ''' </summary>
    Public States As New Dictionary(Of OSCMessengerState.StateEnum, OSCMessengerState)  'Define states by type of state

    Private _state As OSCMessengerState

    Public Overrides ReadOnly Property StagehandType As StagehandTypes
        Get
            Return StagehandTypes.OSCMessenger
        End Get
    End Property

    Public Overrides Property IsSimulating As Boolean
        Set(ByVal value As Boolean)
            If value <> _isSimulating Then
                _isSimulating = value
                Me.NotifyPropertyChanged("IsSimulating")
            End If
        End Set
        Get
            Return _isSimulating
        End Get
    End Property

    Public Property OSCMessengerState As OSCMessengerState

        Set(value As OSCMessengerState)
            ' Compared by reference, since each state is a single shared instance.
            If value IsNot _state Then
                _state = value
                NotifyPropertyChanged("OSCMessengerState")
            End If         'Don't use NotifyAtomicity because there is no tangible value to persist
        End Set

        Get
            Return _state
        End Get
    End Property

    Private ReadOnly _hardwareInfo As New StagehandHardware.NoHardwareInfo(Me)

    Public Overrides Property HardwareInfo As StagehandHardware.StagehandHardwareInfo
        Get
            Return _hardwareInfo
        End Get

        Set(value As StagehandHardware.StagehandHardwareInfo)
            'Nothing to do here, this is required by the interface we inherit from
        End Set
    End Property

    Public Overrides Property Active As Boolean
        Get
            ' Active means any state other than the single Inactive instance.
            Return Not (OSCMessengerState Is States.Item(OSCMessengerState.StateEnum.Inactive)) 'Active when not set to inactive
        End Get

        Set(value As Boolean)
            If value <> Active Then
                If value = True Then
                    ' Only Inactive overrides SetActive, moving to Idle; the guard above means
                    ' this runs only from Inactive.
                    OSCMessengerState.SetActive()
                Else
                    ' No shown state overrides SetInactive, so the base version moves any active
                    ' state straight to Inactive, even mid-movement.
                    OSCMessengerState.SetInactive()
                End If

                NotifyPropertyChanged("Active")         'Don't use NotifyAtomicity because there is no tangible value to persist
                Me.IsDirty = True
            End If
        End Set
    End Property

    Private _LastLibrary As String

    Public Property LastLibrary As String

        Set(value As String)
            _LastLibrary = value
        End Set

        Get
            Return _LastLibrary
        End Get
    End Property

    Public Overrides Sub LoadMovement(move As Movement)
        ' The move is handed to a state method that takes an OSCMessengerMovement, so it must be
        ' one.
        OSCMessengerState.LoadMovement(move)
    End Sub

    Public Overrides Sub RunMovement(move As Movement)
        OSCMessengerState.RunMovement(move)
    End Sub

    Public Overrides Sub UnloadMovement(move As Movement)
        OSCMessengerState.UnloadMovement(move)
    End Sub

    Public Overrides Sub SoftStop()
        OSCMessengerState.SoftStop()
    End Sub

    Public Overrides Function ToString() As String
        Return "OSC Messenger: " & Name
    End Function

    Public Overrides Sub CopyFrom(stagehandToCopy As Stagehand, Optional ByVal copyIpAddress As Boolean = False)
        Name = stagehandToCopy.Name

        ' When copyIpAddress is False the name gets a suffix, so "Fly" becomes "Fly - Copy"; the
        ' flag is not passed on to Connection.CopyFrom.
        If Not copyIpAddress Then
            Name = String.Format("{0} - Copy", Name)
        End If

        Active = stagehandToCopy.Active

        Connection.CopyFrom(stagehandToCopy.Connection)
    End Sub

    Private Sub InitStates()
        States(OSCMessengerState.StateEnum.Complete) = New Complete(Me)
        States(OSCMessengerState.StateEnum.Idle) = New Idle(Me)
        States(OSCMessengerState.StateEnum.Inactive) = New Inactive(Me)
        States(OSCMessengerState.StateEnum.MovementLoaded) = New MovementLoaded(Me)
        States(OSCMessengerState.StateEnum.Running) = New Running(Me)
    End Sub

    Protected Overrides Sub OnNetworkStateChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        'Don't do anything here - because there are no persistable changes
    End Sub

    Protected Overrides Sub ParseNetworkResponse(connection As IConnection, ByVal response As String)
        'Don't parse anything here - because we assume no state-changing responses.
    End Sub
End Class
