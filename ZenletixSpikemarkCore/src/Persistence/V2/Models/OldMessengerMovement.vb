' Models a stored cue entry that sends a message through a Messenger stagehand. It registers
' itself with its OldCue on construction and takes its ID from that cue. Its target is a
' MessengerSpike carrying the message. Any change on that spike raises "Position" and marks the
' movement dirty so it gets saved. Messenger state changes are routed to MessengerStateChanged,
' and a table maps five messenger states to movement statuses.
Imports Zenletix.SpikemarkCore.MessengerStates

Namespace Persistence.V2.Models

    Public Class OldMessengerMovement : Inherits OldMovement

#Region "Fields"

        Private _messenger As Messenger
        Private _oldCue As OldCue
        Private _position As MessengerSpike
        Private _states As Dictionary(Of MessengerState, MovementStateEnum)

#End Region

#Region "Constructors"

        Public Sub New(messenger As Messenger, oldCue As OldCue)
            _messenger = messenger
            _oldCue = oldCue
            _position = New MessengerSpike
            ' Registers with the cue before the state table is built and before any handler is
            ' attached.
            _oldCue.Add(Me)
            InitMovementStates()
            MessengerStateChanged()
            AddHandler _messenger.PropertyChanged, AddressOf MessengerPropertyChanged
            AddHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
        End Sub

#End Region

        Public Overrides Sub Load()

        End Sub

        Public Overrides Sub UnLoad()

        End Sub

        Public Overrides Sub Run()

        End Sub

        Public Overrides Sub CopyFrom(oldMovementToCopy As OldMovement)
            ' Throws InvalidCastException unless both movements are messenger movements. Only the
            ' message is copied, onto the existing spike, so the handler wired to it stays
            ' attached.
            Dim moveMsgr As OldMessengerMovement = CType(oldMovementToCopy, OldMessengerMovement)
            _position.Message = CType(moveMsgr.Position, MessengerSpike).Message
        End Sub

        Public Overrides ReadOnly Property Stagehand() As Stagehand
            Get
                Return _messenger
            End Get
        End Property

        Public ReadOnly Property Messenger() As Messenger
            Get
                Return _messenger
            End Get
        End Property

        Public Overrides ReadOnly Property Parent() As OldMovement
            Get
                Return _oldCue
            End Get
        End Property

        Public Overrides Property ID() As Double
            Get
                Return _oldCue.ID
            End Get
            Set(value As Double)
                Throw New InvalidOperationException("Can't set ID on MessengerMovement.  Set ID on parent cue instead.")
            End Set
        End Property

        Public Overrides Property Owner() As IMovementList
            Get
                Return Nothing
            End Get
            Set(value As IMovementList)
                Throw New InvalidOperationException("Can't change owner of movement after creation.")
            End Set
        End Property

        Public Overrides Sub ParentIDChanged()
            ' The ID is read from the cue, so a cue renumber is surfaced here as an ID change.
            NotifyPropertyChanged("ID")
        End Sub

        Public Overrides Property Position() As Spikes.Spike
            Get
                Return _position
            End Get
            Set(value As Spikes.Spike)
                ' The same instance, or Nothing, is ignored; anything else must be a
                ' MessengerSpike for the cast to succeed.
                If value Is _position OrElse value Is Nothing Then Exit Property
                ' The handler moves to the new spike, so the discarded one no longer marks this
                ' movement dirty.
                RemoveHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
                _position = CType(value, MessengerSpike)
                AddHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
                NotifyPropertyChanged("Position")
                IsDirty = True
            End Set
        End Property

        Private Sub SpikePropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) 'handles _position.propertyChanged
            ' Every spike property change sets IsDirty directly; the spike's own dirty flag is not
            ' watched.
            NotifyPropertyChanged("Position")
            IsDirty = True
        End Sub

#Region "MovementState"

        Private Sub InitMovementStates()
            ' Item assignment adds or overwrites. Only Idle, Complete, Inactive, MovementLoaded
            ' and Running are mapped.
            _states = New Dictionary(Of MessengerState, MovementStateEnum)
            _states.Item(_messenger.States.Item(MessengerState.StateEnum.Idle)) = MovementStateEnum.unloaded
            _states.Item(_messenger.States.Item(MessengerState.StateEnum.Complete)) = MovementStateEnum.complete
            _states.Item(_messenger.States.Item(MessengerState.StateEnum.Inactive)) = MovementStateEnum.inactive
            _states.Item(_messenger.States.Item(MessengerState.StateEnum.MovementLoaded)) = MovementStateEnum.loaded
            _states.Item(_messenger.States.Item(MessengerState.StateEnum.Running)) = MovementStateEnum.running
        End Sub

        Public Sub MessengerStateChanged()
            'Nothing should be needed here.
        End Sub

        Private Sub MessengerPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            ' Only the "MessengerState" property name is acted on.
            Select Case e.PropertyName
                Case "MessengerState"
                    MessengerStateChanged()
            End Select
        End Sub

#End Region

    End Class

End Namespace
