' Ties a Modbus effect to a coil-write spike inside a cue, and takes its ID and description from
' that owning cue. The constructor adds the movement to the cue, maps the effect's states to
' movement states, and then subscribes to change events on both the effect and the spike. Any
' change to the spike's properties is re-raised as a "Position" change, and a dirty spike marks
' the movement dirty so it gets persisted. Replacing the spike moves these subscriptions to the
' new instance. Load, UnLoad and Run do nothing.
Imports Zenletix.SpikemarkCore.ModbusEffectStates
Imports Zenletix.SpikemarkCore.Spikes

Namespace Persistence.V2.Models

    ''' <summary>
    ''' Movement to write one or more Modbus coils upon activation of the cue.
    ''' </summary>
    Public Class OldModbusWriteCoilMovement
        Inherits OldMovement

        ''' <summary>
        ''' The effect is also returned as this movement's Stagehand, so effect and stagehand are
        ''' the same object.
        ''' </summary>
        Dim _modbusEffect As ModbusEffect
        Dim _oldCue As OldCue
        ''' <summary>
        ''' The spike edited for this movement. The movement stays subscribed to the events of
        ''' whichever instance is held here.
        ''' </summary>
        Dim _position As ModbusWriteCoilSpike

        ''' <summary>
        ''' _modbusEffect must be assigned before InitMovementStates runs, because that method reads
        ''' the effect's States table.
        ''' </summary>
        Public Sub New(mb As ModbusEffect, oldCue As OldCue)
            _modbusEffect = mb
            _oldCue = oldCue
            _position = New ModbusWriteCoilSpike()

            _oldCue.Add(Me)

            InitMovementStates()
            ModbusEffectStateChanged()

            ' Watch for state changes on the ModbusEffect object.
            AddHandler _modbusEffect.PropertyChanged, AddressOf ModbusEffectPropertyChanged

            ' watch for property changes on the position
            AddHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
            AddHandler _position.IsDirtyChanged, AddressOf SpikeIsDirtyChanged
        End Sub

        Public Overrides ReadOnly Property Stagehand() As Stagehand
            Get
                Return _modbusEffect
            End Get
        End Property

        Public ReadOnly Property ModbusEffect() As ModbusEffect
            Get
                Return _modbusEffect
            End Get
        End Property

        Public Overrides ReadOnly Property Parent() As OldMovement
            Get
                Return _oldCue
            End Get
        End Property

        Public Overrides Property ID() As Double
            Get
                ' The movement has no ID of its own, so a change to the cue's ID shows up here
                ' through ParentIDChanged.
                Return _oldCue.ID
            End Get
            Set(ByVal Value As Double)
                Throw New InvalidOperationException("Can't set ID on ModbusWriteCoilMovement.  Set ID on parent cue instead.")
            End Set
        End Property

        Public Overrides Property Owner() As IMovementList
            Get
                ' The owner is never exposed, and it cannot be reassigned after construction.
                Return Nothing
            End Get
            Set(ByVal Value As IMovementList)
                Throw New InvalidOperationException("Cannot change owner of movement after creation")
            End Set
        End Property

        ''' <summary>
        ''' Notify everything bound to this movement / cue ID that the value has changed.
        ''' </summary>
        Public Overrides Sub ParentIDChanged()
            ' ID comes from the cue, so bindings only refresh when the cue calls this after its
            ' own ID changes.
            NotifyPropertyChanged("ID")
        End Sub

        Public Overrides Sub Load()

        End Sub

        Public Overrides Sub UnLoad()

        End Sub

        Public Overrides Sub CopyFrom(oldMovementToCopy As OldMovement)
            ' The cast throws if the source is a different movement type.
            Dim m As OldModbusWriteCoilMovement = CType(oldMovementToCopy, OldModbusWriteCoilMovement)
            ' A duplicate is assigned so the two movements don't share one spike. Going through
            ' the setter rewires the event handlers and marks this movement dirty.
            Me.Position = CType(m.Position, ModbusWriteCoilSpike).Duplicate
        End Sub

        Public Overrides Property Position As Spike
            Get
                Return _position
            End Get
            Set(value As Spike)
                ' Assigning the same instance or Nothing leaves the spike unchanged. No
                ' notification is raised and IsDirty is not set.
                If value Is _position Then
                    Exit Property
                ElseIf value Is Nothing Then
                    Exit Property
                Else
                    ' remove event listener from old position.
                    RemoveHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
                    ' The handlers are detached first so that edits to the discarded spike no
                    ' longer reach this movement.
                    RemoveHandler _position.IsDirtyChanged, AddressOf SpikeIsDirtyChanged

                    ' set position
                    _position = CType(value, ModbusWriteCoilSpike)

                    ' add event listener to new position.
                    AddHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
                    AddHandler _position.IsDirtyChanged, AddressOf SpikeIsDirtyChanged

                    ' Set movement IsDirty so that it will be persisted to disk.
                    NotifyPropertyChanged("Position")
                    IsDirty = True
                    ' Load is re-invoked only while the movement is in the loaded state.
                    If Status = MovementStateEnum.loaded Then
                        Load()
                    End If
                End If
            End Set
        End Property

        Private Sub SpikeIsDirtyChanged(sender As IPersistable)
            ' Only a spike turning dirty is passed on. A spike becoming clean never clears the
            ' movement's IsDirty.
            If sender.IsDirty Then
                Me.IsDirty = True
            End If
        End Sub

        Public Overrides Property Description As String
            Get
                Return _oldCue.Description
            End Get
            Set(ByVal value As String)
                ' Writing an equal description returns early, so no change notification is raised.
                If _oldCue.Description = value Then Return
                _oldCue.Description = value
                NotifyPropertyChanged("Description")
            End Set
        End Property

        Public Overrides Sub Run()
            ' nothing to do here
        End Sub

        Dim _states As Dictionary(Of ModbusEffectStates.ModbusEffectState, MovementStateEnum)

        Private Sub InitMovementStates()
            _states = New Dictionary(Of ModbusEffectStates.ModbusEffectState, MovementStateEnum)
            ' Disconnected and Faulted both map to faulted, and Idle maps to unloaded.
            _states(_modbusEffect.States(ModbusEffectStates.ModbusEffectState.StateEnum.Disconnected)) = MovementStateEnum.faulted
            _states(_modbusEffect.States(ModbusEffectStates.ModbusEffectState.StateEnum.MovementLoaded)) = MovementStateEnum.loaded
            _states(_modbusEffect.States(ModbusEffectStates.ModbusEffectState.StateEnum.Complete)) = MovementStateEnum.complete
            _states(_modbusEffect.States(ModbusEffectStates.ModbusEffectState.StateEnum.Faulted)) = MovementStateEnum.faulted
            _states(_modbusEffect.States(ModbusEffectStates.ModbusEffectState.StateEnum.Idle)) = MovementStateEnum.unloaded
            _states(_modbusEffect.States(ModbusEffectStates.ModbusEffectState.StateEnum.Running)) = MovementStateEnum.running
            _states(_modbusEffect.States(ModbusEffectStates.ModbusEffectState.StateEnum.Inactive)) = MovementStateEnum.inactive
        End Sub

        Public Sub ModbusEffectStateChanged()
            ' nothing to do here...
        End Sub

        Private Sub ModbusEffectPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
            ' All property names other than "State" are ignored.
            Select Case e.PropertyName
                Case "State"
                    ModbusEffectStateChanged()
            End Select
        End Sub

        Private Sub SpikePropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
            ' Every property change on the spike, whatever its name, is reported as a change to
            ' Position.
            NotifyPropertyChanged("Position")
        End Sub

        Public Overrides Function ToString() As String
            ' With an ID of 3 and a stagehand named "Pump", this returns "Movement #3
            ' ModbusEffect: Pump".
            Return "Movement #" & ID & " ModbusEffect: " & Stagehand.Name
        End Function

    End Class

End Namespace
