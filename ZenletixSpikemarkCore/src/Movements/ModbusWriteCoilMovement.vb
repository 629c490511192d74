' Couples a movement to one ModbusEffect that writes a coil, with a ModbusWriteCoilSpike as its
' position. The movement state starts as Idle or Inactive from the effect's Active flag. The
' effect's State and Active property changes are then mapped onto End/Begin calls on the movement
' state. Setting Position accepts only another ModbusWriteCoilSpike; it re-wires that spike's
' change and dirty events, marks the movement dirty and reloads the movement when it is already
' loaded. Duplicate and CopyFrom give the new movement the spike returned by the source spike's
' Duplicate.
Imports Zenletix.SpikemarkCore.ModbusEffectStates
Imports Zenletix.SpikemarkCore.ModbusEffectStates.ModbusEffectState.StateEnum

Namespace Movements
'Modbus movement is modeled off of a messenger
Public Class ModbusWriteCoilMovement
    Inherits Movement
    Private ReadOnly _modbusEffect As ModbusEffect
    Private _TimeRemaining As Double
    Private _position As ModbusWriteCoilSpike

    Public Sub New(ByVal mb As ModbusEffect)
        Me.New(mb, Guid.NewGuid)
    End Sub

    Public Sub New(ByVal mb As ModbusEffect, ByVal movementGuid As Guid)
        MyBase.New(mb, movementGuid)
        Me._modbusEffect = mb
        ' Stored directly in the field, bypassing the setter, so the initial spike has no handlers
        ' attached and the movement is not marked dirty here.
        Me._position = New ModbusWriteCoilSpike

        If Me._modbusEffect.Active Then
            Me.State = New GoableStates.Idle(Me, New GoableStates.Strategies.StagehandMovementStrategy(Me))
        Else
            Me.State = New GoableStates.Inactive(Me, New GoableStates.Strategies.StagehandMovementStrategy(Me))
        End If

        AddHandler Me._modbusEffect.PropertyChanged, AddressOf ModbusEffectPropertyChanged
    End Sub

    Public ReadOnly Property ModbusEffect() As ModbusEffect
        Get
            Return Me._modbusEffect
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return $"Modbus write coil Movement ({Guid}) for {Me._modbusEffect.Name}"
        End Get
    End Property
    ''' <summary>
    ''' No duration is reported: the getter returns 0 and set values are dropped.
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
            ' A Nothing value, the current instance, or a spike of any other type is silently
            ' ignored and leaves the old position in place.
            If value IsNot _position AndAlso value IsNot Nothing AndAlso TypeOf (value) Is ModbusWriteCoilSpike Then
                RemoveHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
                RemoveHandler _position.IsDirtyChanged, AddressOf SpikeIsDirtyChanged
                _position = value
                AddHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
                AddHandler _position.IsDirtyChanged, AddressOf SpikeIsDirtyChanged
                NotifyPropertyChanged("Position")
                RaiseTreeIsUpdatingEvent()
                IsDirty = True
                ' The movement is reloaded so the effect picks up the replaced spike.
                If Me.State.IsLoaded Then
                    Me.State.BeginLoad()
                End If
            End If
        End Set
    End Property

    Public Overrides Sub CopyFrom(anotherOldMovement As IGoable)
        Dim oldMovement As ModbusWriteCoilMovement = DirectCast(anotherOldMovement, ModbusWriteCoilMovement)
        ' DirectCast throws InvalidCastException if the source is not a ModbusWriteCoilMovement.
        ' The result of the spike's Duplicate then goes through the Position setter above.
        Me.Position = DirectCast(oldMovement.Position, ModbusWriteCoilSpike).Duplicate
    End Sub

    Public Overrides Function Duplicate(Optional newExecutor As IGoable = Nothing) As IGoable
        Dim newGoable As New ModbusWriteCoilMovement(_modbusEffect)
        newGoable.CopyFrom(Me)
        Return newGoable
    End Function

    ''' <summary>
    ''' True only for another ModbusWriteCoilMovement bound to the same ModbusEffect instance.
    ''' </summary>
    Protected Overrides Function RecursivePreviousNodeSearchCriteriaMatch(other As BaseGoable) As Boolean
        Dim otherMovement As ModbusWriteCoilMovement = TryCast(other, ModbusWriteCoilMovement)
        If otherMovement Is Nothing Then Return False
        Return otherMovement.ModbusEffect Is Me.ModbusEffect
    End Function


    Private Sub ModbusEffectStateChanged()
        Me.RaiseCalculatingStateEvent()
        ' If the effect holds this movement neither as current nor as loaded, the movement is
        ' deactivated when the effect is inactive, and otherwise settles as unloaded.
        If Not Me._modbusEffect.CurrentMovement Is Me And Not Me._modbusEffect.LoadedMovement Is Me Then
            If Me._modbusEffect.IsInactive Then
                Me.State.BeginDeactivate()
            Else
                Me.State.EndUnload()
            End If
        Else
            If Me._modbusEffect.State Is Me._modbusEffect.States(ModbusEffectState.StateEnum.MovementLoaded) Then
                Me.State.EndLoad()
            End If
            If Me._modbusEffect.State Is Me._modbusEffect.States(ModbusEffectState.StateEnum.Running) Then
                Me.State.EndGo()
            End If
            If Me._modbusEffect.State Is Me._modbusEffect.States(ModbusEffectState.StateEnum.Complete) Then
                Me.State.EndComplete()
            End If
            ' Faulted is reported as a fault. The four checks are independent and compare against
            ' the effect's States table by reference.
            If Me._modbusEffect.State Is Me._modbusEffect.States(ModbusEffectState.StateEnum.Faulted) Then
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

    Private Sub ModbusEffectPropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        ' Only the property names State and Active are handled; every other change is ignored.
        If e.PropertyName = "State" Then
            Me.ModbusEffectStateChanged()
        End If
        If e.PropertyName = "Active" Then
            ' Activates the movement state when the effect has turned active, then re-evaluates
            ' the state for both directions of the change.
            If Me.State.IsInactive And _modbusEffect.Active Then
                Me.State.BeginActivate()
            End If
            Me.ModbusEffectStateChanged()
        End If
    End Sub
End Class
End Namespace
