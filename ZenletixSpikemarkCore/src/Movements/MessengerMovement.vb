' Ties a movement to one Messenger device, with a MessengerSpike as its position. The constructor
' sets the movement state to Idle or Inactive from the device's Active flag and listens to the
' device. MessengerState and Active changes are then translated into End/Begin calls on the
' movement state. Replacing the position re-wires the spike events, marks the movement dirty and,
' if the movement is loaded, starts loading again with the new spike.
Imports Zenletix.SpikemarkCore.MessengerStates
Imports Zenletix.SpikemarkCore.MessengerStates.MessengerState.StateEnum
Namespace Movements
Public Class MessengerMovement
    Inherits Movement
    Private ReadOnly _messenger As Messenger
    Private _TimeRemaining As Double
    Private _position As MessengerSpike

    Public Sub New(ByVal messengerDevice As Messenger)
        Me.New(messengerDevice, Guid.NewGuid)
    End Sub
    Public Sub New(ByVal messengerDevice As Messenger, ByVal movementGuid As Guid)
        MyBase.New(messengerDevice, movementGuid)
        Me._messenger = messengerDevice
        ' The spike is assigned to the field directly, so the setter's handler wiring,
        ' notifications and dirty flag do not run for this initial spike.
        Me._position = New MessengerSpike

        If Me._messenger.Active Then
            Me.State = New GoableStates.Idle(Me, New GoableStates.Strategies.StagehandMovementStrategy(Me))
        Else
            Me.State = New GoableStates.Inactive(Me, New GoableStates.Strategies.StagehandMovementStrategy(Me))
        End If

        AddHandler Me._messenger.PropertyChanged, AddressOf StagehandPropertyChanged
    End Sub

    Public ReadOnly Property Messenger() As Messenger
        Get
            Return Me._messenger
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return $"Messenger movement ({Guid}) for {Me._messenger.Name}"
        End Get
    End Property
    ''' <summary>
    ''' Always returns 0; assigned values are ignored.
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

            ' Nothing and the current instance are both ignored, so this setter never makes the
            ' position Nothing.
            If value IsNot _position AndAlso value IsNot Nothing Then
                RemoveHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
                RemoveHandler _position.IsDirtyChanged, AddressOf SpikeIsDirtyChanged
                _position = value
                AddHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
                AddHandler _position.IsDirtyChanged, AddressOf SpikeIsDirtyChanged
                NotifyPropertyChanged("Position")
                RaiseTreeIsUpdatingEvent()
                IsDirty = True
                ' A loaded movement is loaded again so the device receives the new spike.
                If Me.State.IsLoaded Then
                    Me.State.BeginLoad()
                End If
            End If

        End Set
    End Property


    Public Overrides Sub CopyFrom(otherMove As IGoable)
        ' Passes the source's spike object itself, so both movements then refer to the same spike.
        ' DirectCast throws InvalidCastException for a source that is not a MessengerMovement.
        Me.Position = DirectCast(otherMove, MessengerMovement).Position
    End Sub

    Public Overrides Function Duplicate(Optional newExecutor As IGoable = Nothing) As IGoable
        Dim newGoable As MessengerMovement = New MessengerMovement(Me._messenger)
        newGoable.CopyFrom(Me)
        Return newGoable
    End Function

    ''' <summary>
    ''' Matches only another MessengerMovement on the same Messenger instance, compared by
    ''' reference.
    ''' </summary>
    Protected Overrides Function RecursivePreviousNodeSearchCriteriaMatch(other As BaseGoable) As Boolean
        Dim otherMovement As MessengerMovement = TryCast(other, MessengerMovement)
        If otherMovement Is Nothing Then Return False
        Return otherMovement.Messenger Is Me.Messenger
    End Function

    Private Sub MessengerStateChanged()
        Me.RaiseCalculatingStateEvent()
        ' When the device holds this movement neither as current nor as loaded, only two outcomes
        ' apply: deactivation if the device is in its Inactive state, otherwise unload.
        If Not Me._messenger.CurrentMovement Is Me And Not Me._messenger.LoadedMovement Is Me Then
            If Me._messenger.MessengerState Is Me._messenger.States(MessengerState.StateEnum.Inactive) Then
                Me.State.BeginDeactivate()
            Else
                Me.State.EndUnload()
            End If
        Else
            ' Only MovementLoaded, Running and Complete are mapped; any other device state leaves
            ' the movement state untouched.
            If Me._messenger.MessengerState Is Me._messenger.States(MessengerState.StateEnum.MovementLoaded) Then
                Me.State.EndLoad()
            End If
            If Me._messenger.MessengerState Is Me._messenger.States(MessengerState.StateEnum.Running) Then
                Me.State.EndGo()
            End If
            If Me._messenger.MessengerState Is Me._messenger.States(MessengerState.StateEnum.Complete) Then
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
        If e.PropertyName = "MessengerState" Then
            Me.MessengerStateChanged()
        End If
        ' BeginActivate only moves an inactive movement when the device is active.
        ' MessengerStateChanged then runs for either direction of the change.
        If e.PropertyName = "Active" Then
            If Me.State.IsInactive And _messenger.Active Then
                Me.State.BeginActivate()
            End If
            Me.MessengerStateChanged()
        End If
    End Sub
End Class
End Namespace
