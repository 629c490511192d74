' Represents one Fx device's step within a cue. On construction it registers itself in the Fx's
' ordered movement list and in its parent cue, and it takes its ID and Description from that cue.
' Its Status is derived from the Fx's state through a lookup table, but only while the Fx names
' this movement as its current one. Load, UnLoad and Run are passed to the Fx. Changes on the
' FxSpike position are re-raised as "Value" notifications and dirty flags.
Option Explicit On
Option Strict On
Imports System.ComponentModel
Imports System.Collections.Generic


Public Class FxMovement
    Inherits Movement


    Private _fx As Fx
    Private _cue As Cue
    Private _position As Spikes.FxSpike

    Public Sub New(fx As Fx, cue As Cue)
        ' The fields are assigned before the movement is registered anywhere, so members such as
        ' ID (read from _cue) and Owner (read from _fx) already work during registration.
        _fx = fx
        _cue = cue

        _position = New Spikes.FxSpike

        _fx.Movements.InsertOrdered(Me)
        _cue.Add(Me)

        ' _states must be built before FxStateChanged runs, because that method indexes the table
        ' when this movement is the Fx's current one.
        InitMovementStates()
        FxStateChanged()

        AddHandler _fx.PropertyChanged, AddressOf FxPropertyChanged
        AddHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
        AddHandler _position.IsDirtyChanged, AddressOf SpikeIsDirtyChanged

    End Sub

    ''' <summary>
    ''' Copies only the four outputs into this movement's existing spike, so the handlers on
    ''' _position stay attached. The argument must be an FxMovement, or CType throws
    ''' InvalidCastException.
    ''' </summary>
    Public Overrides Sub CopyFrom(anotherMovement As Movement)
        Dim fxCopySpike = CType(CType(anotherMovement, FxMovement).Position, Spikes.FxSpike)
        Dim fxSpike = CType(Me.Position, Spikes.FxSpike)

        fxSpike.Output1 = fxCopySpike.Output1
        fxSpike.Output2 = fxCopySpike.Output2
        fxSpike.Output3 = fxCopySpike.Output3
        fxSpike.Output4 = fxCopySpike.Output4

    End Sub

    Public Overrides ReadOnly Property Stagehand As Stagehand
        Get
            Return _fx
        End Get
    End Property

    Public ReadOnly Property Fx As Fx
        Get
            Return _fx
        End Get
    End Property

    Public Overrides ReadOnly Property Parent As Movement
        Get
            Return _cue
        End Get
    End Property

    ''' <summary>
    ''' ID always mirrors the parent cue. Any attempt to set it throws.
    ''' </summary>
    Public Overrides Property ID As Double
        Get
            Return _cue.ID
        End Get
        Set(value As Double)
            Throw New InvalidOperationException("Can't set ID on FxMovement.  Set ID on parent cue instead.")
        End Set
    End Property


    Public Overrides Property Owner As IMovementList
        Get
            Return _fx.Movements
        End Get
        Set(ByVal value As IMovementList)
            Throw New InvalidOperationException("Cannot change owner of movement after creation")
        End Set
    End Property

    ''' <summary>
    ''' Removing and reinserting makes InsertOrdered place this movement again after the parent
    ''' cue's ID has changed.
    ''' </summary>
    Public Overrides Sub ParentIDChanged()
        _fx.Movements.Remove(Me)
        _fx.Movements.InsertOrdered(Me)
        NotifyPropertyChanged("ID")
    End Sub

    Public Overrides Sub Load()
        _fx.LoadMovement(Me)
    End Sub

    Public Overrides Sub UnLoad()
        _fx.UnloadMovement(Me)
    End Sub

    Public Overrides Property Position As Spikes.Spike
        Get
            Return _position
        End Get
        Set(value As Spikes.Spike)
            ' The same instance or Nothing is ignored. Any other value must be an FxSpike, or
            ' CType throws.
            If value Is _position Then Return
            If value Is Nothing Then Return

            ' Listeners are moved from the old spike to the new one, so the old spike no longer
            ' marks this movement dirty or raises "Value".
            RemoveHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
            RemoveHandler _position.IsDirtyChanged, AddressOf SpikeIsDirtyChanged
            _position = CType(value, Spikes.FxSpike)
            AddHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
            AddHandler _position.IsDirtyChanged, AddressOf SpikeIsDirtyChanged

            NotifyPropertyChanged("Value")
            IsDirty = True
            ' A loaded movement is loaded again so the Fx receives the new spike.
            If Status = MovementStateEnum.loaded Then Load()
        End Set
    End Property

    ''' <summary>
    ''' A spike only ever sets this movement dirty; clearing the spike's flag does not clear this
    ''' one.
    ''' </summary>
    Private Sub SpikeIsDirtyChanged(sender As IPersistable)
        If sender.IsDirty Then IsDirty = True
    End Sub

    Public Overrides Property Description() As String
        Get
            Return _cue.Description
        End Get
        Set(value As String)
            If _cue.Description <> value Then
                _cue.Description = value
                NotifyPropertyChanged("Description")
            End If
        End Set
    End Property

    Public Overrides Sub Run()
        _fx.RunMovement(Me)
    End Sub


    ''' <summary>
    ''' Maps each state object exposed by the Fx to the status this movement reports while it is the
    ''' Fx's current movement.
    ''' </summary>
    Private _states As Dictionary(Of FxStates.FxState, MovementStateEnum)


    Private Sub InitMovementStates()
        _states = New Dictionary(Of FxStates.FxState, MovementStateEnum)
        ' Disconnected, EStop, Fault and SoftStopping all become faulted. Idle and ManualOutput
        ' become unloaded. MovementLoaded becomes loaded, which RunNextCueFxAction waits for
        ' before executing.
        _states(_fx.states(FxStates.FxState.FxStateEnum.Complete)) = MovementStateEnum.complete
        _states(_fx.states(FxStates.FxState.FxStateEnum.Disconnected)) = MovementStateEnum.faulted
        _states(_fx.states(FxStates.FxState.FxStateEnum.EStop)) = MovementStateEnum.faulted
        _states(_fx.states(FxStates.FxState.FxStateEnum.Fault)) = MovementStateEnum.faulted
        _states(_fx.states(FxStates.FxState.FxStateEnum.Idle)) = MovementStateEnum.unloaded
        _states(_fx.states(FxStates.FxState.FxStateEnum.ManualOutput)) = MovementStateEnum.unloaded
        _states(_fx.states(FxStates.FxState.FxStateEnum.Running)) = MovementStateEnum.running
        _states(_fx.states(FxStates.FxState.FxStateEnum.MovementLoaded)) = MovementStateEnum.loaded
        _states(_fx.states(FxStates.FxState.FxStateEnum.SoftStopping)) = MovementStateEnum.faulted
        _states(_fx.states(FxStates.FxState.FxStateEnum.Inactive)) = MovementStateEnum.inactive

    End Sub


    ''' <summary>
    ''' Example: if another movement is current and the Fx is Running, this one reports unloaded; if
    ''' the Fx is Inactive, it reports inactive. If this movement is current and the Fx is Running,
    ''' the table gives running.
    ''' </summary>
    Public Sub FxStateChanged()

        If Not _fx.CurrentMovement Is Me Then
            If _fx.FxState Is _fx.states(FxStates.FxState.FxStateEnum.Inactive) Then
                Status = MovementStateEnum.inactive
            Else
                Status = MovementStateEnum.unloaded
            End If
        Else
            Status = _states(_fx.FxState)
        End If
    End Sub

    ''' <summary>
    ''' Only the Fx's "FxState" property affects this movement.
    ''' </summary>
    Private Sub FxPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "FxState"
                FxStateChanged()
        End Select
    End Sub

    ''' <summary>
    ''' Any property change on the spike is reported as a change of "Value".
    ''' </summary>
    Private Sub SpikePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        NotifyPropertyChanged("Value")
    End Sub

    Public Overrides Function ToString() As String
        Return "Movement #" & ID & " Fx: " & Stagehand.Name
    End Function

End Class
