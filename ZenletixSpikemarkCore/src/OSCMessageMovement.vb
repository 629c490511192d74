' Movement that sends an OSC message through an OSC stagehand. It is a child of one cue, takes its
' ID from that cue, and keeps the message in an OSCMessageSpike held as its position. Load, unload
' and run are handed to the stagehand. Its displayed status follows the stagehand's messenger
' state and is recomputed whenever the stagehand reports an OSCMessengerState change. Changes
' inside the spike are re-raised as Position changes and mark the movement dirty.
Imports System.ComponentModel
Imports Zenletix.SpikemarkCore.OSCMessengerStates
Imports Zenletix.SpikemarkCore.Spikes

Public Class OSCMessageMovement
    Inherits Movement

    ''' <summary>
    ''' _cue is assigned before the movement is inserted into the stagehand list or added to the
    ''' cue, because ID and Parent read it. InitMovementStates must run before
    ''' MessengerStateChanged, which looks statuses up in _states.
    ''' </summary>
    Public Sub New(hand As OSCStagehand, cue As Cue)
        _oscStagehand = hand
        _cue = cue
        _position = New OSCMessageSpike()
        _oscStagehand.Movements.InsertOrdered(Me)
        _cue.Add(Me)
        ' register state changes (which cares about Cue state)
        InitMovementStates()

        MessengerStateChanged()
        AddHandler _oscStagehand.PropertyChanged, AddressOf OSCMessagePropertyChanged
        AddHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
    End Sub

    Private _states As Dictionary(Of OSCMessengerState, MovementStateEnum)
    Private _oscStagehand As OSCStagehand

    Public Overrides ReadOnly Property Stagehand As Stagehand
        Get
            Return _oscStagehand
        End Get
    End Property

    Public ReadOnly Property Messenger As OSCStagehand
        Get
            Return _oscStagehand
        End Get
    End Property

    Dim _cue As Cue


    Public Overrides ReadOnly Property Parent As Movement
        Get
            Return _cue
        End Get
    End Property

    ''' <summary>
    ''' Always mirrors the parent cue's ID. Setting it throws, so renumbering must happen on the
    ''' cue.
    ''' </summary>
    Public Overrides Property ID As Double
        Get
            Return _cue.ID
        End Get
        Set(value As Double)
            Throw New InvalidOperationException("Can't set ID on MessengerMovement.  Set ID on parent cue instead.")
        End Set
    End Property

    Public Overrides Property Owner As IMovementList
        Get
            'assume OSC MessengerMovements live as the only child of a Cue and hand their ownership over to
            ' the cue management (or the OSC MessagerStagehand
            Return _oscStagehand.Movements
        End Get
        Set(value As IMovementList)
            Throw New InvalidOperationException("Can't change owner of movement after creation.")
        End Set
    End Property


    Private _position As OSCMessageSpike
    Public Overloads Overrides Property Position As Spike

        Get
            Return _position
        End Get
        Set(value As Spike)
            ' Assigning the same spike or Nothing is ignored. Otherwise the change handler moves
            ' from the old spike to the new one, so edits to the detached spike stop marking this
            ' movement dirty. A Spike that is not an OSCMessageSpike makes CType throw.
            If Not (value Is _position Or value Is Nothing) Then
                RemoveHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
                _position = CType(value, OSCMessageSpike)
                AddHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
                NotifyPropertyChanged("Position")
                IsDirty = True
            End If
        End Set
    End Property

    ' stagehand has a definition of load   There is allowed only a single messenger movement at a time 
    ' (not concurrent execution).  
    Public Overrides Sub Load()
        _oscStagehand.LoadMovement(Me)
    End Sub

    Public Overrides Sub UnLoad()
        _oscStagehand.UnloadMovement(Me)
    End Sub

    Public Overrides Sub Run()
        _oscStagehand.RunMovement(Me)
    End Sub

    Public Overrides Sub CopyFrom(movementToCopy As Movement)
        ' Copies the message and its string onto the existing spike instead of replacing it, so
        ' the spike's change handler stays attached. DirectCast throws if the source is not an
        ' OSCMessageMovement.
        Dim moveToCopy = DirectCast(movementToCopy, OSCMessageMovement)
        _position.OSCMessage = CType(moveToCopy.Position, OSCMessageSpike).OSCMessage
        _position.MessageString = CType(moveToCopy.Position, OSCMessageSpike).MessageString
    End Sub

    ' Movement state information
    Public Sub MessengerStateChanged()
        ' Example: when another movement is loaded on the same stagehand, this one is not current
        ' and the stagehand is not Inactive, so it shows unloaded. Once it is current and the
        ' stagehand is Running, it shows running. A current messenger state missing from _states
        ' makes the lookup throw.
        If _oscStagehand.CurrentMovement IsNot Me Then
            ' We are no longer the current movement.  Either display unloaded or inactive depending my whether the OSCMessenger is inactive
            If _oscStagehand.OSCMessengerState Is _oscStagehand.States(OSCMessengerState.StateEnum.Inactive) Then
                Me.Status = MovementStateEnum.inactive
            Else
                Me.Status = MovementStateEnum.unloaded
            End If

        Else
            ' Display the MessengerState directly when it is current 
            Me.Status = _states(_oscStagehand.OSCMessengerState)
        End If
    End Sub


    Private Sub InitMovementStates()
        ' Keys come from the stagehand's States table, the same source MessengerStateChanged
        ' compares against. Only these five states have a mapping, and Idle is shown as unloaded.
        _states = New Dictionary(Of OSCMessengerState, MovementStateEnum)
        _states.Item(_oscStagehand.States(OSCMessengerState.StateEnum.Idle)) = MovementStateEnum.unloaded
        _states.Item(_oscStagehand.States(OSCMessengerState.StateEnum.Complete)) = MovementStateEnum.complete
        _states.Item(_oscStagehand.States(OSCMessengerState.StateEnum.Inactive)) = MovementStateEnum.inactive
        _states.Item(_oscStagehand.States(OSCMessengerState.StateEnum.MovementLoaded)) = MovementStateEnum.loaded
        _states.Item(_oscStagehand.States(OSCMessengerState.StateEnum.Running)) = MovementStateEnum.running
    End Sub

    Private Sub SpikePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        NotifyPropertyChanged("Position")
        IsDirty = True
    End Sub

    Private Sub OSCMessagePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Only OSCMessengerState changes matter here; other stagehand property changes are
        ' ignored.
        Select Case e.PropertyName
            Case "OSCMessengerState"
                MessengerStateChanged()
        End Select
    End Sub
End Class
