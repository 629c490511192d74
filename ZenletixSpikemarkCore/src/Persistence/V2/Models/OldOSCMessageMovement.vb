' Models an OSC message step inside a cue by pairing an OSC stagehand with an OSC message spike.
' The constructor adds the movement to its cue, builds a map from the stagehand's messenger states
' to movement states, and subscribes to PropertyChanged on both the stagehand and the spike. Any
' change to the spike, or replacing it, is reported as a Position change and marks the movement
' dirty. Its ID is read from the cue and cannot be set, and Owner is always Nothing and cannot be
' set. Load, UnLoad, Run and MessengerStateChanged have empty bodies.
Imports Zenletix.SpikemarkCore.Spikes
Imports Zenletix.SpikemarkCore.OSCMessengerStates

Namespace Persistence.V2.Models
    Public Class OldOSCMessageMovement
        Inherits OldMovement

        Private _oscStagehand As OSCStagehand
        Private _oldCue As OldCue
        Private _position As OSCMessageSpike
        ''' <summary>
        ''' Keyed by the state objects from the stagehand's States lookup rather than by enum
        ''' values, so a lookup needs those same instances.
        ''' </summary>
        Private _states As Dictionary(Of OSCMessengerState, MovementStateEnum)

        Public Sub New(ByVal hand As OSCStagehand, ByVal oldCue As OldCue)
            _oscStagehand = hand
            _oldCue = oldCue
            _position = New OSCMessageSpike
            ' Constructing the object is what attaches it to the cue, before the state map and
            ' event handlers are set up.
            _oldCue.Add(Me)
            InitMovementStates()
            MessengerStateChanged()
            AddHandler _oscStagehand.PropertyChanged, AddressOf OSCMessagePropertyChanged
            ' This handler is moved to the new spike whenever Position is replaced.
            AddHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
        End Sub

        Private Sub InitMovementStates()
            _states = New Dictionary(Of OSCMessengerState, MovementStateEnum)
            ' Five messenger states are mapped, e.g. Idle becomes unloaded and MovementLoaded
            ' becomes loaded; any other state has no entry.
            _states(_oscStagehand.States(OSCMessengerState.StateEnum.Idle)) = MovementStateEnum.unloaded
            _states(_oscStagehand.States(OSCMessengerState.StateEnum.Complete)) = MovementStateEnum.complete
            _states(_oscStagehand.States(OSCMessengerState.StateEnum.Inactive)) = MovementStateEnum.inactive
            _states(_oscStagehand.States(OSCMessengerState.StateEnum.MovementLoaded)) = MovementStateEnum.loaded
            _states(_oscStagehand.States(OSCMessengerState.StateEnum.Running)) = MovementStateEnum.running

        End Sub

        Public Overrides ReadOnly Property Stagehand() As Stagehand
            Get
                Return _oscStagehand
            End Get
        End Property

        Public ReadOnly Property Messenger As OSCStagehand
            Get
                Return _oscStagehand
            End Get
        End Property


        Public Overrides ReadOnly Property Parent() As OldMovement
            Get
                Return _oldCue
            End Get
        End Property

        ''' <summary>
        ''' Get movement id... same as Parent's Cue id
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Property ID() As Double
            Get
                Return _oldCue.ID
            End Get
            Set(ByVal value As Double)
                Throw New InvalidOperationException("Can't set ID on MessengerMovement.  Set ID on parent cue instead.")
            End Set
        End Property

        Public Overrides Property Owner As IMovementList
            Get
                ' The movement is reached through Parent, its cue, rather than through an owning
                ' movement list.
                Return Nothing
            End Get
            Set(value As IMovementList)
                Throw New InvalidOperationException("Can't change owner of movement after creation.")
            End Set
        End Property


        Public Overrides Property Position() As Spikes.Spike
            Get
                Return _position
            End Get
            Set(ByVal value As Spikes.Spike)

                ' Assigning the current spike or Nothing is ignored, so no event fires and the
                ' dirty flag is unchanged.
                If (value Is _position) Or (value Is Nothing) Then
                    'don't change
                Else
                    ' Detaches from the old spike before the swap, so later edits to the discarded
                    ' spike no longer mark this movement dirty.
                    RemoveHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
                    ' Throws InvalidCastException for any spike that is not an OSCMessageSpike.
                    _position = DirectCast(value, OSCMessageSpike)
                    AddHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
                    NotifyPropertyChanged("Position")
                    IsDirty = True
                End If
            End Set
        End Property


        Public Overrides Sub Load()

        End Sub

        Public Overrides Sub UnLoad()

        End Sub

        Public Overrides Sub Run()

        End Sub

        ''' <summary>
        ''' Copies only the message content into this movement's existing spike, keeping that spike
        ''' instance and its handler; the source must be an OldOSCMessageMovement or the cast
        ''' throws.
        ''' </summary>
        Public Overrides Sub CopyFrom(ByVal oldMovementToCopy As OldMovement)
            Dim MessengerMovementToCopy As OldOSCMessageMovement
            MessengerMovementToCopy = DirectCast(oldMovementToCopy, OldOSCMessageMovement)

            DirectCast(_position, OSCMessageSpike).OSCMessage = DirectCast(MessengerMovementToCopy.Position, OSCMessageSpike).OSCMessage
            DirectCast(_position, OSCMessageSpike).MessageString = DirectCast(MessengerMovementToCopy.Position, OSCMessageSpike).MessageString
        End Sub

        ''' <summary>
        ''' Any spike property change, whatever its name, is raised upward as Position and sets
        ''' IsDirty.
        ''' </summary>
        Private Sub SpikePropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
            NotifyPropertyChanged("Position")
            IsDirty = True
        End Sub

        Private Sub OSCMessagePropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
            ' Only a change to the stagehand's OSCMessengerState property reaches the state
            ' handler; all other stagehand property changes are ignored.
            Select Case e.PropertyName
                Case "OSCMessengerState"
                    MessengerStateChanged()
            End Select
        End Sub

        Public Sub MessengerStateChanged()

        End Sub
    End Class
End Namespace
