' Attaches a movement to one OSCStagehand, with an OSCMessageSpike holding the message to send.
' The constructor chooses an Idle or Inactive movement state from the stagehand's Active flag and
' subscribes to its PropertyChanged. OSCMessengerState and Active changes then drive End/Begin
' calls on the movement state through MessengerStateChanged. Assigning Position re-wires the spike
' events, marks the movement dirty and reloads a loaded movement. CopyFrom copies the message
' string and message object into this movement's own spike rather than replacing it.
Imports Zenletix.SpikemarkCore.OSCMessengerStates
Imports Zenletix.SpikemarkCore.OSCMessengerStates.OSCMessengerState.StateEnum
Namespace Movements
Public Class OSCMessengerMovement
    Inherits Movement
    Private ReadOnly _OSCMessenger As OSCStagehand
    Private _TimeRemaining As Double
    Private _position As OSCMessageSpike

    Public Sub New(ByVal oscMessenger As OSCStagehand)
        Me.New(oscMessenger, Guid.NewGuid)
    End Sub
    Public Sub New(ByVal oscMessenger As OSCStagehand, ByVal movementGuid As Guid)
        MyBase.New(oscMessenger, movementGuid)
        Me._OSCMessenger = oscMessenger
        ' Set on the field directly, so the setter's handler wiring, notifications and dirty flag
        ' are skipped for the initial spike.
        Me._position = New OSCMessageSpike

        If Me._OSCMessenger.Active Then
            Me.State = New GoableStates.Idle(Me, New GoableStates.Strategies.StagehandMovementStrategy(Me))
        Else
            Me.State = New GoableStates.Inactive(Me, New GoableStates.Strategies.StagehandMovementStrategy(Me))
        End If

        ' Every OSCMessengerMovement on a stagehand subscribes here. Each one filters the change
        ' in MessengerStateChanged against the stagehand's current and loaded movement.
        AddHandler Me._OSCMessenger.PropertyChanged, AddressOf StagehandPropertyChanged
    End Sub

    Public ReadOnly Property OSCStagehand() As OSCStagehand
        Get
            Return Me._OSCMessenger
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return $"OSC messenger movement ({Guid}) for {Me._OSCMessenger.Name}"
        End Get
    End Property
    ''' <summary>
    ''' Always returns 0; the setter discards its value.
    ''' </summary>
    Public Overrides Property TotalTime() As Double
        Get
            Return 0
        End Get
        Set(ByVal value As Double)
        End Set
    End Property

    Public Overrides ReadOnly Property TimeRemaining() As Double
        Get
            Return Me._TimeRemaining
        End Get
    End Property
    Public Overrides Property Position() As Spikes.Spike
        Get
            Return Me._position
        End Get
        Set(ByVal value As Spikes.Spike)

            ' Nothing and the current spike are rejected. In every other case the handlers follow
            ' the new spike.
            If value IsNot _position AndAlso value IsNot Nothing Then
                RemoveHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
                RemoveHandler _position.IsDirtyChanged, AddressOf SpikeIsDirtyChanged
                _position = value
                AddHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
                AddHandler _position.IsDirtyChanged, AddressOf SpikeIsDirtyChanged
                NotifyPropertyChanged("Position")
                RaiseTreeIsUpdatingEvent()
                IsDirty = True
                ' A loaded movement is loaded again so the stagehand uses the new message.
                If Me.State.IsLoaded Then
                    Me.State.BeginLoad()
                End If
            End If

        End Set
    End Property

    Public Overrides Sub CopyFrom(otherMove As IGoable)
        ' TryCast yields Nothing for a source of another type, and reading its Position then
        ' throws NullReferenceException.
        Dim otherSpike As OSCMessageSpike = DirectCast(TryCast(otherMove, OSCMessengerMovement).Position, OSCMessageSpike)
        ' Values are copied onto this movement's existing spike, so it keeps its own instance and
        ' handlers.
        DirectCast(Me.Position, OSCMessageSpike).MessageString = otherSpike.MessageString
        DirectCast(Me.Position, OSCMessageSpike).OSCMessage = otherSpike.OSCMessage
    End Sub

    Public Overrides Function Duplicate(Optional newExecutor As IGoable = Nothing) As IGoable
        Dim newGoable As OSCMessengerMovement = New OSCMessengerMovement(Me._OSCMessenger)
        newGoable.CopyFrom(Me)
        Return newGoable
    End Function

    ''' <summary>
    ''' True only for another OSCMessengerMovement on the same OSCStagehand instance, compared by
    ''' reference.
    ''' </summary>
    Protected Overrides Function RecursivePreviousNodeSearchCriteriaMatch(other As BaseGoable) As Boolean
        Dim otherMovement As OSCMessengerMovement = TryCast(other, OSCMessengerMovement)
        If otherMovement Is Nothing Then Return False
        Return otherMovement.OSCStagehand Is Me.OSCStagehand
    End Function

    Private Sub MessengerStateChanged()
        Me.RaiseCalculatingStateEvent()
        ' When the stagehand holds this movement neither as current nor as loaded, the movement is
        ' deactivated if the stagehand is in its Inactive state, and otherwise treated as
        ' unloaded.
        If Not Me._OSCMessenger.CurrentMovement Is Me And Not Me._OSCMessenger.LoadedMovement Is Me Then
            If Me._OSCMessenger.OSCMessengerState Is Me._OSCMessenger.States(OSCMessengerState.StateEnum.Inactive) Then
                Me.State.BeginDeactivate()
            Else
                Me.State.EndUnload()
            End If
        Else
            ' Only MovementLoaded, Running and Complete are mapped; any other stagehand state
            ' leaves the movement state unchanged.
            If Me._OSCMessenger.OSCMessengerState Is Me._OSCMessenger.States(OSCMessengerState.StateEnum.MovementLoaded) Then
                Me.State.EndLoad()
            End If
            If Me._OSCMessenger.OSCMessengerState Is Me._OSCMessenger.States(OSCMessengerState.StateEnum.Running) Then
                Me.State.EndGo()
            End If
            If Me._OSCMessenger.OSCMessengerState Is Me._OSCMessenger.States(OSCMessengerState.StateEnum.Complete) Then
                Me.State.EndComplete()
            End If
        End If
    End Sub

    Private Sub SpikeIsDirtyChanged(sender As IPersistable)
        If sender.IsDirty Then
            IsDirty = True
        End If
    End Sub
    Private Sub SpikePropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        NotifyPropertyChanged("Position")
        RaiseTreeIsUpdatingEvent()
    End Sub

    Private Sub StagehandPropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "OSCMessengerState" Then
            Me.MessengerStateChanged()
        End If
        If e.PropertyName = "Active" Then
            ' Activates first when needed, then re-evaluates for either direction of the Active
            ' change.
            If Me.State.IsInactive And _OSCMessenger.Active Then
                Me.State.BeginActivate()
            End If
            Me.MessengerStateChanged()
        End If
    End Sub
End Class
End Namespace
