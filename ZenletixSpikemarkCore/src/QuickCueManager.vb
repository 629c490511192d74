' A QuickCueManager builds and drives a single ad-hoc move that takes a selection of stagehands to
' one shared position, speed and acceleration. The constructor turns the selection into a
' SequenceStep with one movement per ungrouped motor, whole group and partial-group motor, and it
' hooks each motor's limit changes. The Position, Speed and Acceleration setters clamp their
' values to the tightest limits of those motors and push them into every movement. Load and Unload
' deactivate and reactivate the group siblings left out of a partial selection, and the step
' unloads itself when it completes. LoadToPlayback and LoadStepToPlayback wrap a step in a
' reusable Cue and place it on a playback.
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore.GoableStates
Imports System.ComponentModel
Imports System.Collections.Immutable
Imports Zenletix.SpikemarkCore.Spikes
Imports Zenletix.SpikemarkCore.Movements

Public Class QuickCueManager
    Inherits BaseComponent

#Region " Fields "

    Private ReadOnly _sequenceStep As SequenceStep
    Private _playback As Playback
    ''' <summary>
    ''' Filled while the step is built. It holds motors that were active and share a group with a
    ''' partially selected motor but are not selected themselves.
    ''' </summary>
    Private _stagehandsToRestore As HashSet(Of Stagehand)
    Private ReadOnly _stagehands As IdentityStagehandList

    Private _cue As Cue
    ''' <summary>
    ''' True when _cue currently carries _sequenceStep and false when it carries a step supplied to
    ''' LoadStepToPlayback, so LoadToPlayback knows when to rebuild.
    ''' </summary>
    Private _cueHoldsQuickStep As Boolean

    Private _position As Double
    Private _speed As Double
    Private _acceleration As Double

#End Region ' Fields

#Region " Construction "

    ''' <summary>
    ''' Passing an oldManager hands its values over to the new manager. The old manager is unloaded
    ''' and stopped, and the new manager then inherits its position, speed and acceleration and
    ''' detaches its motor handlers.
    ''' </summary>
    Public Sub New(stagehands As IdentityStagehandList, Optional oldManager As QuickCueManager = Nothing)
        _stagehands = stagehands

        _sequenceStep = New SequenceStep
        _stagehandsToRestore = New HashSet(Of Stagehand)
        ' Unloading the old manager first reactivates any motors it deactivated, so they are
        ' recorded again when the sequence step is built.
        If oldManager IsNot Nothing Then
            If oldManager.State.IsLoaded Then
                oldManager.Unload()
            End If
            If oldManager.State.IsRunning Then
                oldManager.EndQuickCue()
            End If
        End If
        ' Built while the backing fields are still zero; the values assigned below reach the
        ' movements through UpdateMovementValues.
        BuildTheSequenceStep()
        AddHandler _sequenceStep.PropertyChanged, AddressOf HandleSequenceStepPropertyChanged
        NotifyPropertyChanged("IsEnabled")

        ' A single motor selection starts from that motor's default speed and acceleration.
        If _stagehands IsNot Nothing AndAlso
                _stagehands.Items.Count = 1 AndAlso
                TypeOf _stagehands.Items(0) Is Motor Then
            Dim motor = CType(_stagehands.Items(0), Motor)
            Me.Speed = motor.Speed.DefaultValue
            Me.Acceleration = motor.Speed.DefaultAccel
        End If

        ' Position is always copied and is re-clamped to the new selection's limits. Speed and
        ' acceleration are copied only when they are non-zero: an old speed of 0 leaves the motor
        ' default set above.
        If oldManager IsNot Nothing Then
            Me.Position = oldManager.Position

            If Not Doubles.IsZero(oldManager.Speed) Then Me.Speed = oldManager.Speed
            If Not Doubles.IsZero(oldManager.Acceleration) Then Me.Acceleration = oldManager.Acceleration

            ' This runs last because the old manager's getters read above depend on its motors.
            oldManager.RemoveMotorHandlers()
        End If
    End Sub

    ''' <summary>
    ''' Walks the same three motor sets that BuildTheSequenceStep hooks, so every handler added
    ''' there is removed here.
    ''' </summary>
    Public Sub RemoveMotorHandlers()
        If _stagehands Is Nothing Then Exit Sub
        For Each thisMotor In _stagehands.UngroupedMotors
            RemoveHandler thisMotor.Position.PropertyChanged, AddressOf HandleMotorPropertyChanged
            RemoveHandler thisMotor.Speed.PropertyChanged, AddressOf HandleMotorPropertyChanged
        Next
        For Each thisGroup In _stagehands.Groups
            For Each thisMotor In thisGroup.Motors
                RemoveHandler thisMotor.Position.PropertyChanged, AddressOf HandleMotorPropertyChanged
                RemoveHandler thisMotor.Speed.PropertyChanged, AddressOf HandleMotorPropertyChanged
            Next
        Next
        For Each thisMotor In _stagehands.PartialGroups
            RemoveHandler thisMotor.Position.PropertyChanged, AddressOf HandleMotorPropertyChanged
            RemoveHandler thisMotor.Speed.PropertyChanged, AddressOf HandleMotorPropertyChanged
        Next
    End Sub

#End Region ' Construction

#Region " Public Properties "

    Public Shared ReadOnly Property QuickCueDescription As String
        Get
            Return "Quick move to position"
        End Get
    End Property

    Public ReadOnly Property Stagehands As IdentityStagehandList
        Get
            Return _stagehands
        End Get
    End Property

    ''' <summary>
    ''' False for no list, an empty list, or a list flagged as various stagehands.
    ''' </summary>
    Public ReadOnly Property IsEnabled As Boolean
        Get
            If _stagehands Is Nothing Then
                Return False
            End If
            If _stagehands.IsEmpty Then
                Return False
            End If
            If _stagehands.IsVariousStagehands Then
                Return False
            End If
            Return True
        End Get
    End Property

    Public ReadOnly Property SequenceStep As SequenceStep
        Get
            Return _sequenceStep
        End Get
    End Property

    Public ReadOnly Property State As GoableStates.BaseGoableState
        Get
            Return Me._sequenceStep.State
        End Get
    End Property

    Public ReadOnly Property Cue As Cue
        Get
            Return _cue
        End Get
    End Property

#Region " Position "

    Public ReadOnly Property MaxAllowablePosition As Double
        Get
            If _stagehands Is Nothing Then
                Return 0.0R
            End If
            ' Prepend(Double.MaxValue) keeps Min from throwing on an empty set and makes an empty
            ' set neutral. Example: MaxForward values of 10 and 8 give 8, and a non-null list with
            ' no motors gives Double.MaxValue.
            Dim min1 As Double = _stagehands.UngroupedMotors.Select(Function(m) m.Position.MaxForward).Prepend(Double.MaxValue).Min()
            Dim min2 As Double = _stagehands.Groups.SelectMany(Function(group) group.Motors).Select(Function(m) m.Position.MaxForward).Prepend(Double.MaxValue).Min()
            Dim min3 As Double = _stagehands.PartialGroups.Select(Function(m) m.Position.MaxForward).Prepend(Double.MaxValue).Min()

            Return Math.Min(Math.Min(min1, min2), min3)
        End Get
    End Property

    Public ReadOnly Property MinAllowablePosition As Double
        Get
            If _stagehands Is Nothing Then
                Return 0.0R
            End If

            ' Mirror of the maximum: the largest MinReverse wins, so limits of -5 and -2 give -2,
            ' and the allowed range is the overlap of every motor's range.
            Dim max1 As Double = _stagehands.UngroupedMotors.Select(Function(m) m.Position.MinReverse).Prepend(Double.MinValue).Max()
            Dim max2 As Double = _stagehands.Groups.SelectMany(Function(group) group.Motors).Select(Function(m) m.Position.MinReverse).Prepend(Double.MinValue).Max()
            Dim max3 As Double = _stagehands.PartialGroups.Select(Function(m) m.Position.MinReverse).Prepend(Double.MinValue).Max()

            Return Math.Max(Math.Max(max1, max2), max3)
        End Get
    End Property

    Public Property Position As Double
        Get
            ' Limits can tighten after a value was set. Reading goes through the setter, so the
            ' stored value, the movements and listeners all follow the new bound.
            If _position < Me.MinAllowablePosition Then
                Me.Position = Me.MinAllowablePosition
            End If
            If _position > Me.MaxAllowablePosition Then
                Me.Position = Me.MaxAllowablePosition
            End If
            Return _position
        End Get
        Set(value As Double)
            ' With a range of -2 to 8, setting 12 stores 8. A change smaller than 0.001 is treated
            ' as no change, so nothing is logged, pushed or notified.
            If value < Me.MinAllowablePosition Then
                value = Me.MinAllowablePosition
            End If
            If value > Me.MaxAllowablePosition Then
                value = Me.MaxAllowablePosition
            End If
            If Doubles.AreEqual(value, _position, 0.001) Then Exit Property
            ActivityLog.LogTrace(Me, $"Changing Position from {_position} to {value}")
            _position = value
            UpdateMovementValues()
            NotifyPropertyChanged("Position")
        End Set
    End Property

#End Region ' Position

#Region " Speed "

    Public ReadOnly Property MaxAllowableSpeed As Double
        Get
            If _stagehands Is Nothing Then
                Return 0.0R
            End If

            Dim min1 As Double = _stagehands.UngroupedMotors.Select(Function(m) m.Speed.Max).Prepend(Double.MaxValue).Min()
            Dim min2 As Double = _stagehands.Groups.SelectMany(Function(group) group.Motors).Select(Function(m) m.Speed.Max).Prepend(Double.MaxValue).Min()
            Dim min3 As Double = _stagehands.PartialGroups.Select(Function(m) m.Speed.Max).Prepend(Double.MaxValue).Min()

            Return Math.Min(Math.Min(min1, min2), min3)
        End Get
    End Property

    Public Property Speed As Double
        Get
            If _speed > Me.MaxAllowableSpeed Then
                Me.Speed = Me.MaxAllowableSpeed
            End If
            Return _speed
        End Get
        Set(value As Double)
            ' The sign is dropped, so -3 becomes 3, and the result is capped by the lowest
            ' Speed.Max of all selected motors.
            value = Math.Abs(value)
            If value > Me.MaxAllowableSpeed Then
                value = Me.MaxAllowableSpeed
            End If
            If Doubles.AreEqual(value, _speed, 0.001) Then Exit Property
            ActivityLog.LogTrace(Me, $"Changing Speed from {_speed} to {value}")
            _speed = value
            UpdateMovementValues()
            NotifyPropertyChanged("Speed")
        End Set
    End Property

#End Region ' Speed

#Region " Acceleration "

    Public Property Acceleration As Double
        Get
            ' Acceleration is capped by MaxAllowableSpeed, the same ceiling as speed, both when
            ' read and when written.
            If _acceleration > Me.MaxAllowableSpeed Then
                Me.Acceleration = Me.MaxAllowableSpeed
            End If
            Return _acceleration
        End Get
        Set(value As Double)
            value = Math.Abs(value)
            If value > Me.MaxAllowableSpeed Then
                value = Me.MaxAllowableSpeed
            End If
            If Doubles.AreEqual(value, _acceleration, 0.001) Then Exit Property
            ActivityLog.LogTrace(Me, $"Changing Acceleration from {_acceleration} to {value}")
            _acceleration = value
            UpdateMovementValues()
            NotifyPropertyChanged("Acceleration")
        End Set
    End Property

#End Region ' Acceleration

#End Region ' Public Properties

#Region " Public Commands "

    ''' <summary>
    ''' The step is loaded first and the excluded group siblings are then deactivated; Unload
    ''' reverses both steps.
    ''' </summary>
    Public Sub Load()
        ActivityLog.LogInfo(Me, "Load Execute")
        _sequenceStep.Load()
        For Each stagehand In _stagehandsToRestore
            DirectCast(stagehand, Motor).Active = False
        Next
    End Sub

    Public Sub LoadToPlayback(playback As Playback, playbackManager As IPlaybackManager)
        ' The cue is created once and reused by later calls, including calls from
        ' LoadStepToPlayback.
        If _cue Is Nothing Then
            _cue = New Cue(0.0R)
            AddChildrenToCue(playback)
        End If

        ' Moving to another playback, or a cue built for a step, drops the old triggers and builds
        ' a new one. On first creation _playback already matches, so this is skipped.
        If _playback IsNot playback OrElse Not _cueHoldsQuickStep Then
            _cue.Children.Clear()
            AddChildrenToCue(playback)
        End If

        playbackManager.LoadCue(_cue)
        ' The playback's go loads the step again; loading it here offers the panel's Run and Unload.
        Load()
    End Sub

    ''' <summary>
    ''' Replaces the cue's contents with a new trigger and sequence that hold the given step instead
    ''' of the quick-move step. The description is set only when the cue is first created here, so a
    ''' cue created earlier keeps its description.
    ''' </summary>
    Public Sub LoadStepToPlayback(playback As Playback, playbackManager As IPlaybackManager, stp As SequenceStep)
        If _cue Is Nothing Then
            _cue = New Cue(0.0R)
            _cue.Description = QuickCueDescription
            Dim stpCue As Cue = TryCast(stp.GetHead, Cue)
            If stpCue IsNot Nothing Then
                _cue.Description = $"Start in the middle of cue {stpCue.CueNumber}"
            End If

        End If

        _cue.Children.Clear()
        ' Marks the cue as holding a foreign step, so the next LoadToPlayback rebuilds it around
        ' _sequenceStep.
        _cueHoldsQuickStep = False

        ' The executor is captured before the step joins the new sequence and is written back
        ' afterwards, so stp keeps the executor it had on entry.
        Dim executor As IGoable = stp.Executor
        Dim newTrigger = _cue.AddNewPlaybackGoTrigger(playback)
        newTrigger.DisplayName = "Load From Here"
        Dim newSequence As Sequence = newTrigger.Executee
        newSequence.DisplayName = "Load From Here"

        newSequence.Children.Add(stp)
        ' Quick cues on the previous playback are cleared before the manager switches to the new
        ' one.
        If _playback IsNot Nothing Then _playback.ClearQuickCues()
        _playback = playback

        stp.Executor = executor

        playbackManager.LoadCue(_cue)
    End Sub

    ''' <summary>
    ''' Shared by both load paths. It leaves the cue holding one trigger on the given playback whose
    ''' sequence contains the quick-move step.
    ''' </summary>
    Private Sub AddChildrenToCue(playback As Playback)
        Dim newTrigger = _cue.AddNewPlaybackGoTrigger(playback)
        newTrigger.DisplayName = "Move To Position"
        Dim newSequence As Sequence = newTrigger.Executee
        newSequence.DisplayName = "Move To Position"

        newSequence.Children.Add(_sequenceStep)
        _cueHoldsQuickStep = True
        If _playback IsNot Nothing Then _playback.ClearQuickCues()
        _playback = playback
    End Sub

    Public Sub Unload()
        ActivityLog.LogInfo(Me, "Unload Execute")
        _sequenceStep.Unload()
        For Each stagehand In _stagehandsToRestore
            DirectCast(stagehand, Motor).Active = True
        Next
    End Sub

    Public Sub Go()
        ActivityLog.LogInfo(Me, "Go Execute")
        _sequenceStep.Go()
    End Sub

    ''' <summary>
    ''' The soft stop happens only while the step is running, and the unload always follows, so
    ''' motors deactivated by Load are reactivated.
    ''' </summary>
    Public Sub EndQuickCue()
        ActivityLog.LogInfo(Me, "End Execute")
        SoftStop()
        Unload()
    End Sub

    Public Sub SoftStop()
        If Not Me.SequenceStep.State.IsRunning Then Exit Sub

        ActivityLog.LogInfo(Me, "Soft Stop Execute")
        For Each stagehand In _stagehands.Items
            stagehand.SoftStop()
        Next
    End Sub

    ''' <summary>
    ''' Does nothing while the step runs. The spike object itself, not just its value, is given to
    ''' every motor movement, including those inside group movements.
    ''' </summary>
    Public Sub SetSpike(newSpike As Spike)
        If _sequenceStep.State.IsRunning Then Exit Sub

        For Each movement As Movement In _sequenceStep.Children
            Dim groupmovement As GroupMovement = TryCast(movement, GroupMovement)
            If groupmovement IsNot Nothing Then
                For Each motorMovement As MotorMovement In groupmovement.Children
                    motorMovement.Position = newSpike
                Next
            End If
            Dim motorMove As MotorMovement = TryCast(movement, MotorMovement)
            If motorMove IsNot Nothing And groupmovement Is Nothing Then
                motorMove.Position = newSpike
            End If
        Next
        ' The backing field is written directly, bypassing clamping and UpdateMovementValues, so
        ' the movements keep the spike rather than being overwritten with a plain value.
        _position = newSpike.Value
        NotifyPropertyChanged("Position")
    End Sub

#End Region ' Public Commands

#Region " Private Methods "

    ''' <summary>
    ''' Reads go through the clamping getters, so the movements always receive bounded values.
    ''' Deceleration is set equal to Acceleration.
    ''' </summary>
    Private Sub UpdateMovementValues()
        For Each movement As Movement In _sequenceStep.Children
            Dim groupmovement As GroupMovement = TryCast(movement, GroupMovement)
            If groupmovement IsNot Nothing Then
                For Each motorMovement As MotorMovement In groupmovement.Children
                    ' For a group, each child motor movement is updated individually instead of
                    ' the group movement.
                    motorMovement.Position.Value = Me.Position
                    motorMovement.Speed = Me.Speed
                    motorMovement.Acceleration = Me.Acceleration
                    motorMovement.Deceleration = Me.Acceleration
                Next
            End If
            Dim motorMove As MotorMovement = TryCast(movement, MotorMovement)
            ' A motor movement is handled here only when it is not a group movement, which avoids
            ' updating the same movement twice.
            If motorMove IsNot Nothing And groupmovement Is Nothing Then
                motorMove.Position.Value = Me.Position
                motorMove.Speed = Me.Speed
                motorMove.Acceleration = Me.Acceleration
                motorMove.Deceleration = Me.Acceleration
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each ungrouped motor gets its own movement, each whole group gets one group movement, and
    ''' each partial-group motor gets its own movement. Every motor in every set has its position
    ''' and speed limits hooked.
    ''' </summary>
    Private Sub BuildTheSequenceStep()
        If _stagehands IsNot Nothing Then
            'create motormovements for ungrouped motors
            For Each thisMotor In _stagehands.UngroupedMotors
                Dim newMotorMovement As MotorMovement = _sequenceStep.AddNewMotorMovement(thisMotor)
                newMotorMovement.Position.Value = Me.Position
                newMotorMovement.Speed = Me.Speed
                newMotorMovement.Acceleration = Me.Acceleration
                AddHandler thisMotor.Position.PropertyChanged, AddressOf HandleMotorPropertyChanged
                AddHandler thisMotor.Speed.PropertyChanged, AddressOf HandleMotorPropertyChanged
            Next

            'create groupmovements for the groups
            For Each thisGroup In _stagehands.Groups
                Dim newGroupMovement As GroupMovement = _sequenceStep.AddNewGroupMovement(thisGroup)
                newGroupMovement.Position.Value = Me.Position
                newGroupMovement.Speed = Me.Speed
                newGroupMovement.Acceleration = Me.Acceleration
                For Each thisMotor In thisGroup.Motors
                    AddHandler thisMotor.Position.PropertyChanged, AddressOf HandleMotorPropertyChanged
                    AddHandler thisMotor.Speed.PropertyChanged, AddressOf HandleMotorPropertyChanged
                Next
            Next

            'create motormovements for partial groups and keep track of stuff that needs to get its active status restored
            For Each thisMotor In _stagehands.PartialGroups
                Dim newMotorMovement As MotorMovement = _sequenceStep.AddNewMotorMovement(thisMotor)
                newMotorMovement.Position.Value = Me.Position
                newMotorMovement.Speed = Me.Speed
                newMotorMovement.Acceleration = Me.Acceleration
                AddHandler thisMotor.Position.PropertyChanged, AddressOf HandleMotorPropertyChanged
                AddHandler thisMotor.Speed.PropertyChanged, AddressOf HandleMotorPropertyChanged

                ' Finds the group the partial motor belongs to, so that its active, unselected
                ' siblings can be recorded for deactivation during Load.
                Dim thisGroup As MotorGroup = _stagehands.MotorGroupProvider.GetGroupMotorFromChildMotor(thisMotor)
                For Each groupMotor In thisGroup.Motors
                    If (Not _stagehands.PartialGroups.Contains(groupMotor)) AndAlso
                            groupMotor.Active Then
                        _stagehandsToRestore.Add(groupMotor)
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each limit change is mapped to the derived properties it affects. Position, Speed and
    ''' Acceleration are raised as well because their getters may re-clamp on the next read.
    ''' </summary>
    Private Sub HandleMotorPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "MaxForward" Then NotifyPropertyChanged("MaxAllowablePosition")
        If e.PropertyName = "MaxForward" Then NotifyPropertyChanged("Position")
        If e.PropertyName = "MinReverse" Then NotifyPropertyChanged("MinAllowablePosition")
        If e.PropertyName = "MinReverse" Then NotifyPropertyChanged("Position")
        If e.PropertyName = "Max" Then NotifyPropertyChanged("MaxAllowableSpeed")
        If e.PropertyName = "Max" Then NotifyPropertyChanged("Speed")
        If e.PropertyName = "Max" Then NotifyPropertyChanged("Acceleration")
    End Sub


    Private Sub HandleSequenceStepPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "State" Then NotifyPropertyChanged("State")
        ' When the step completes it is unloaded automatically, which also reactivates the
        ' excluded group siblings.
        If e.PropertyName = "State" AndAlso _sequenceStep.State.IsComplete Then Unload()
    End Sub

#End Region ' Private Methods

    Public Overrides Function ToString() As String
        Return "Quick Cue Manager"
    End Function
End Class
