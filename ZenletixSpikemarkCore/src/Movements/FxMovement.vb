' Binds a movement to one Fx device and keeps the movement's state object in step with that
' device. The constructor picks Idle or Inactive from the device's Active flag and subscribes to
' the device's PropertyChanged. When the device reports an FxState or Active change,
' FxStateChanged maps the device state onto End/Begin calls on the movement state, depending on
' whether the device's current or loaded movement is this one. The position is an FxSpike with
' four outputs, and its change and dirty events are forwarded as Position notifications and as
' this movement's dirty flag. Duplicate builds a fresh movement for the same device and copies
' those outputs.
Imports Zenletix.SpikemarkCore.FxStates
Imports Zenletix.SpikemarkCore.FxStates.FxState.FxStateEnum
Namespace Movements
Public Class FxMovement
    Inherits Movement
    Private ReadOnly _fx As Fx

    Public Sub New(ByVal fxDevice As Fx)
        Me.New(fxDevice, Guid.NewGuid)
    End Sub
    Public Sub New(ByVal fxDevice As Fx, ByVal movementGuid As Guid)
        MyBase.New(fxDevice, movementGuid)
        Me._fx = fxDevice
        ' This goes through the Position setter, so the initial spike gets its handlers attached
        ' and the new movement starts out dirty.
        Me.Position = New Spikes.FxSpike()

        If Me._fx.Active Then
            Me.State = New GoableStates.Idle(Me, New GoableStates.Strategies.StagehandMovementStrategy(Me))
        Else
            Me.State = New GoableStates.Inactive(Me, New GoableStates.Strategies.StagehandMovementStrategy(Me))
        End If
        ' Every FxMovement built for a device subscribes here, so each one sees every FxState and
        ' Active change of that device and filters for itself in FxStateChanged.
        AddHandler Me._fx.PropertyChanged, AddressOf FxPropertyChanged
    End Sub

    Public ReadOnly Property Fx() As Fx
        Get
            Return Me._fx
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return $"Fx movmemnt ({Guid}) for {Me._fx.Name}"
        End Get
    End Property

    ''' <summary>
    ''' Fx movements report no duration: the getter is fixed at 0 and assigned values are discarded.
    ''' </summary>
    Public Overrides Property TotalTime() As Double
        Get
            Return 0
        End Get
        Set(ByVal value As Double)
        End Set
    End Property

    Private _TimeRemaining As Double
    Public Overrides ReadOnly Property TimeRemaining() As Double
        Get
            Return Me._TimeRemaining
        End Get
    End Property
    Private _position As Spikes.FxSpike
    Public Overrides Property Position As Spikes.Spike
        Get
            Return _position
        End Get
        Set(value As Spikes.Spike)
            ' Assigning the same instance does nothing. Otherwise the handlers move from the old
            ' spike to the new one, so the old spike can no longer mark this movement dirty. A
            ' Nothing value is accepted here and leaves no spike hooked.
            If value IsNot _position Then
                If _position IsNot Nothing Then
                    RemoveHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
                    RemoveHandler _position.IsDirtyChanged, AddressOf SpikeIsDirtyChanged
                End If
                _position = value
                If _position IsNot Nothing Then
                    AddHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
                    AddHandler _position.IsDirtyChanged, AddressOf SpikeIsDirtyChanged
                End If
                NotifyPropertyChanged("Position")
                RaiseTreeIsUpdatingEvent()
                IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only the four output values are copied onto this movement's own spike, which keeps its
    ''' instance and handlers. DirectCast throws InvalidCastException if the source is not an
    ''' FxMovement.
    ''' </summary>
    Public Overrides Sub CopyFrom(anotherOldMovement As IGoable)
        Dim oframe As Spikes.FxSpike = DirectCast(DirectCast(anotherOldMovement, FxMovement).Position, Spikes.FxSpike)
        Dim frame As Spikes.FxSpike = DirectCast(Me.Position, Spikes.FxSpike)
        frame.Output1 = oframe.Output1
        frame.Output2 = oframe.Output2
        frame.Output3 = oframe.Output3
        frame.Output4 = oframe.Output4
    End Sub

    ''' <summary>
    ''' newExecutor is not used; the copy gets a new Guid and the same device.
    ''' </summary>
    Public Overrides Function Duplicate(Optional newExecutor As IGoable = Nothing) As IGoable
        Dim newGoable As New FxMovement(_fx)
        newGoable.CopyFrom(Me)
        Return newGoable
    End Function

    ''' <summary>
    ''' Matches only another FxMovement bound to the very same Fx instance, compared by reference.
    ''' </summary>
    Protected Overrides Function RecursivePreviousNodeSearchCriteriaMatch(other As BaseGoable) As Boolean
        Dim fxMove As FxMovement = TryCast(other, FxMovement)
        If fxMove Is Nothing Then Return False
        Return fxMove.Fx Is Me._fx
    End Function

    Private Sub FxStateChanged()
        Me.RaiseCalculatingStateEvent()
        ' If the device holds this movement neither as current nor as loaded, the change concerns
        ' another movement. This one is then deactivated when the device went inactive, and
        ' otherwise treated as unloaded.
        If Not Me._fx.CurrentMovement Is Me And Not Me._fx.LoadedMovement Is Me Then
            If Me._fx.IsInactive Then
                Me.State.BeginDeactivate()
            Else
                Me.State.EndUnload()
            End If
        Else
            ' Each device state is checked separately against the device's states table by
            ' reference. EStop and SoftStopping are reported to the movement state as a fault, the
            ' same as Fault.
            If Me._fx.FxState Is Me._fx.states.Item(FxState.FxStateEnum.MovementLoaded) Then
                Me.State.EndLoad()
            End If
            If Me._fx.FxState Is Me._fx.states.Item(FxState.FxStateEnum.Running) Then
                Me.State.EndGo()
            End If
            If Me._fx.FxState Is Me._fx.states.Item(FxState.FxStateEnum.Complete) Then
                Me.State.EndComplete()
            End If
            If Me._fx.FxState Is Me._fx.states.Item(FxState.FxStateEnum.Fault) Then
                Me.State.EndFault()
            End If

            If Me._fx.FxState Is Me._fx.states.Item(FxState.FxStateEnum.EStop) Then
                Me.State.EndFault()
            End If

            If Me._fx.FxState Is Me._fx.states.Item(FxState.FxStateEnum.SoftStopping) Then
                Me.State.EndFault()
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

    Private Sub FxPropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "FxState" Then
            Me.FxStateChanged()
        End If
        ' On activation the movement state leaves Inactive first. The state is then re-evaluated
        ' in every case, so deactivation is also picked up.
        If e.PropertyName = "Active" Then
            If Me.State.IsInactive And _fx.Active Then
                Me.State.BeginActivate()
            End If
            Me.FxStateChanged()
        End If
    End Sub


End Class
End Namespace
