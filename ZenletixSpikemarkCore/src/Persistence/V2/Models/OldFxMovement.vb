' Models a stored cue entry that drives an Fx stagehand. The movement belongs to one OldCue,
' registers itself with it on construction, and reads its ID and description from that cue instead
' of holding its own. Its target is an FxSpike holding four outputs. Changes on that spike are
' re-raised as a "Value" property change, and the spike's dirty flag is passed up to the movement
' so the owning list knows to save. Fx state changes are routed through FxPropertyChanged to
' FxStateChanged, and a table maps each Fx state to a movement status.
Imports Zenletix.SpikemarkCore.FxStates
Imports Zenletix.SpikemarkCore.Spikes

Namespace Persistence.V2.Models

    Public Class OldFxMovement : Inherits OldMovement

#Region "Fields"

        Private _fx As Fx
        Private _oldCue As OldCue
        ''' <summary>
        ''' Current target spike. Only the instance held here has its PropertyChanged and
        ''' IsDirtyChanged wired to this movement.
        ''' </summary>
        Private _position As FxSpike
        Private _states As Dictionary(Of FxState, MovementStateEnum)

#End Region

#Region "Constructor"

        Public Sub New(fx As Fx, oldCue As OldCue)
            _fx = fx
            _oldCue = oldCue
            _position = New FxSpike

            ' The movement adds itself to the cue before its state table is built and before any
            ' handler is attached, so the cue already holds it while the rest of the setup runs.
            _oldCue.Add(Me)
            InitMovementStates()
            FxStateChanged()
            AddHandler _fx.PropertyChanged, AddressOf FxPropertyChanged
            AddHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
            AddHandler _position.IsDirtyChanged, AddressOf SpikeIsDirtyChanged
        End Sub

#End Region

        Public Overrides Sub CopyFrom(anotherOldMovement As OldMovement)
            ' Both casts throw InvalidCastException unless the other movement is an OldFxMovement.
            ' The outputs are copied onto the existing spike rather than replacing it, so the
            ' handlers wired to that spike stay in place.
            Dim fxSpikeToCopy As FxSpike = CType(CType(anotherOldMovement, OldFxMovement).Position, FxSpike)
            Dim fxSpike As FxSpike = CType(Me.Position, FxSpike)
            fxSpike.Output1 = fxSpikeToCopy.Output1
            fxSpike.Output2 = fxSpikeToCopy.Output2
            fxSpike.Output3 = fxSpikeToCopy.Output3
            fxSpike.Output4 = fxSpikeToCopy.Output4
        End Sub

        Public Overrides ReadOnly Property Stagehand() As Stagehand
            Get
                Return _fx
            End Get
        End Property

        Public ReadOnly Property Fx() As Fx
            Get
                Return _fx
            End Get
        End Property

        Public Overrides ReadOnly Property Parent() As OldMovement
            Get
                Return _oldCue
            End Get
        End Property

        ''' <summary>
        ''' Always read from the parent cue, so renumbering the cue renumbers this movement; the
        ''' setter always throws.
        ''' </summary>
        Public Overrides Property ID() As Double
            Get
                Return _oldCue.ID
            End Get
            Set(value As Double)
                Throw New InvalidOperationException("Can't set ID on FxMovement.  Set ID on parent cue instead.")
            End Set
        End Property

        Public Overrides Property Owner() As IMovementList
            Get
                Return Nothing
            End Get
            Set(value As IMovementList)
                Throw New InvalidOperationException("Cannot change owner of movement after creation")
            End Set
        End Property

        Public Overrides Sub ParentIDChanged()
            'Do nothing
        End Sub

        Public Overrides Sub Load()
            'I don't  have to do anything to load an fx move.
        End Sub

        Public Overrides Sub UnLoad()
            'Nothing required here.
        End Sub

        Public Overrides Property Position() As Spikes.Spike
            Get
                Return _position
            End Get
            Set(value As Spikes.Spike)
                ' Assigning the spike already held, or Nothing, is ignored; any other value must
                ' be an FxSpike for the CType to succeed.
                If value IsNot _position AndAlso value IsNot Nothing Then
                    ' Handlers move from the old spike to the new one, so edits to the discarded
                    ' spike no longer reach this movement.
                    RemoveHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
                    RemoveHandler _position.IsDirtyChanged, AddressOf SpikeIsDirtyChanged
                    _position = CType(value, FxSpike)
                    AddHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
                    AddHandler _position.IsDirtyChanged, AddressOf SpikeIsDirtyChanged
                    NotifyPropertyChanged("Value") 'This means the spike will create a command if defined and changed by the user.
                    IsDirty = True 'When spike is created, changes always raise OldMovement.isDirty so it knows it has to be saved.
                    ' Load is called only when the status reads loaded at the moment of the swap.
                    If Status = MovementStateEnum.loaded Then
                        Load()
                    End If
                End If
            End Set
        End Property

        Private Sub SpikeIsDirtyChanged(sender As IPersistable)
            ' Only a true flag is passed on; a spike going clean never clears the movement's dirty
            ' flag.
            If sender.IsDirty = True Then
                IsDirty = True
            End If
        End Sub

        Public Overrides Property Description() As String
            Get
                Return (_oldCue.Description)
            End Get
            Set(value As String)
                ' Writes through to the cue and raises Description on this movement only when the
                ' text actually differs.
                If _oldCue.Description <> value Then
                    _oldCue.Description = value
                    NotifyPropertyChanged("Description")
                End If
            End Set
        End Property

        Public Overrides Sub Run()
        End Sub

#Region "MovementState"

        Private Sub InitMovementStates()
            ' Item assignment adds or overwrites, so if two enum values returned the same state
            ' object the later mapping would win. Disconnected, EStop, Fault and SoftStopping all
            ' map to faulted; Idle and ManualOutput both map to unloaded.
            _states = New Dictionary(Of FxState, MovementStateEnum)
            _states.Item(_fx.states.Item(FxState.FxStateEnum.Complete)) = MovementStateEnum.complete
            _states.Item(_fx.states.Item(FxState.FxStateEnum.Disconnected)) = MovementStateEnum.faulted
            _states.Item(_fx.states.Item(FxState.FxStateEnum.EStop)) = MovementStateEnum.faulted
            _states.Item(_fx.states.Item(FxState.FxStateEnum.Fault)) = MovementStateEnum.faulted
            _states.Item(_fx.states.Item(FxState.FxStateEnum.Idle)) = MovementStateEnum.unloaded
            _states.Item(_fx.states.Item(FxState.FxStateEnum.ManualOutput)) = MovementStateEnum.unloaded
            _states.Item(_fx.states.Item(FxState.FxStateEnum.Running)) = MovementStateEnum.running
            _states.Item(_fx.states.Item(FxState.FxStateEnum.MovementLoaded)) = MovementStateEnum.loaded
            _states.Item(_fx.states.Item(FxState.FxStateEnum.SoftStopping)) = MovementStateEnum.faulted
            _states.Item(_fx.states.Item(FxState.FxStateEnum.Inactive)) = MovementStateEnum.inactive
        End Sub

        Public Sub FxStateChanged()
            'Does this need to raise a loaded property changed to alert the GUI?  maybe some properties would have been disabled while it was loading...
        End Sub

        Private Sub FxPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            ' Only the "FxState" property name is acted on; every other Fx property change is
            ' ignored.
            Select Case e.PropertyName
                Case "FxState"
                    FxStateChanged()
            End Select
        End Sub

#End Region

        'Any spike changes create a Movement IsDirty property change, which alerts the MoveItemList and causes a save.
        Private Sub SpikePropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) 'handles _position.propertyChanged
            NotifyPropertyChanged("Value") 'This means the spike will create a command if defined and the user changes it and IsDirty = True
        End Sub

        Public Overrides Function ToString() As String
            ' With ID 3 this yields "Movement #3 Fx: " followed by the Fx name.
            Return "Movement #" & ID & " Fx: " & Me.Stagehand.Name
        End Function

    End Class

End Namespace
