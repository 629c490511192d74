' Arms a Sequence to start when a given Playback issues a Go. Each constructor subscribes to that
' playback's PlaybackGoExecuted event. Load registers this trigger as the playback's
' ArmedPlaybackGoTrigger and records on the sequence whether this trigger ran it as primary or
' secondary executor. HandlePlaybackGoExecuted then loads through the strategy, but only for the
' armed trigger and only once. A sequence can be attached as the main executee or anonymously as a
' secondary executor. Unload swaps in a fresh Idle state.
Imports System.ComponentModel
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore.GoableCollections
Imports Zenletix.SpikemarkCore.GoableStates

Namespace Triggers
Public Class PlaybackGoTrigger
    Inherits BaseTrigger

#Region "Class Data"
    ''' <summary>
    ''' Fixed for the life of the trigger. The constructors read it straight away to subscribe, so
    ''' passing Nothing to them throws NullReferenceException.
    ''' </summary>
    Private ReadOnly _playback As Playback
    Private _displayName As String
    Private _TotalTime As Double
#End Region

#Region "Constructors"
    Public Sub New(guid As Guid, playback As Playback, executionStrategy As BaseTriggerExecutionStrategy)
        MyBase.New(guid, executionStrategy, New PlaybackGoTriggerExecuteeCollection())
        _playback = playback
        AddHandler _playback.PlaybackGoExecuted, AddressOf HandlePlaybackGoExecuted
    End Sub

    Public Sub New(playback As Playback, newExecutor As IGoable, newExecutee As IGoable)
        MyBase.New(newExecutor, newExecutee, New PlaybackGoTriggerExecuteeCollection())
        _playback = playback
        AddHandler _playback.PlaybackGoExecuted, AddressOf HandlePlaybackGoExecuted
    End Sub

    Public Sub New(playback As Playback, newExecutor As IGoable, newExecutee As IGoable, newStrategy As BaseTriggerExecutionStrategy)
        MyBase.New(newExecutor, newExecutee, newStrategy, New PlaybackGoTriggerExecuteeCollection())
        _playback = playback
        AddHandler _playback.PlaybackGoExecuted, AddressOf HandlePlaybackGoExecuted
    End Sub
#End Region

#Region "Properties"
    Public Shadows ReadOnly Property Children As PlaybackGoTriggerExecuteeCollection
        Get
            Return DirectCast(Executees, PlaybackGoTriggerExecuteeCollection)
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            If _playback Is Nothing Then
                Return "Playback Go Trigger"
            End If
            Return $"Playback {_playback.Number} Go Trigger"
        End Get
    End Property

    Public ReadOnly Property Playback As Playback
        Get
            Return _playback
        End Get
    End Property

    Property DisplayName As String
        Set(value As String)
            If value = _displayName Then
                Return
            End If
            _displayName = value
            NotifyPropertyChanged(NameOf(DisplayName))
        End Set
        Get
            Return _displayName
        End Get
    End Property

    ''' <summary>
    ''' A plain stored value, unlike the computed TotalTime of the other triggers.
    ''' </summary>
    Public Overrides Property TotalTime As Double
        Set(value As Double)
            _TotalTime = value
        End Set
        Get
            Return _TotalTime
        End Get
    End Property
#End Region

#Region "Public Methods"
    Public Overrides Sub Load()
        MyBase.Load()
        ' After the base load, the state moves on to BeginGo.
        State.BeginGo()
        ' Arms this trigger. Because the handler ignores any trigger that is not the armed one,
        ' only the most recently loaded trigger on a playback reacts to its Go.
        Playback.ArmedPlaybackGoTrigger = Me
        ' Executee must be a Sequence here. Any other type makes DirectCast throw.
        Dim seq As Sequence = DirectCast(Executee, Sequence)
        ' When this trigger is the sequence's own Executor, LastRunExecutor is cleared. When it is
        ' attached through AddSequenceAnonymously, this trigger is recorded instead.
        If seq.Executor Is Me Then
            seq.LastRunExecutor = Nothing
        Else
            seq.LastRunExecutor = Me
        End If
    End Sub

    Public Overrides Sub Unload()
        MyBase.Unload()
        ' Replaces the state with a new Idle using a TriggerStrategy, so the trigger can be loaded
        ' again.
        State = New Idle(Me, New Strategies.TriggerStrategy(Me))
    End Sub

    Public Overrides Sub MoveGoableToMe(goable As IGoable)
        ' Anything other than a Sequence is ignored.
        Dim seq As Sequence = TryCast(goable, Sequence)
        If seq Is Nothing Then
            Return
        End If
        'get original executor seq
        Dim previousExecutor As BaseTrigger = DirectCast(seq.Executor, BaseTrigger)
        'reset new executor seq
        Executee = seq
        'set original executor seq executee null
        If previousExecutor IsNot Nothing Then
            ' The previous executor gives up the sequence so that it is no longer its executee.
            ' DirectCast requires that executor to be a BaseTrigger or Nothing.
            previousExecutor.Executee = Nothing
        End If
    End Sub

    Public Sub AddSequenceAnonymously(goable As IGoable)
        Dim seq As Sequence = TryCast(goable, Sequence)
        If seq Is Nothing Then
            Return
        End If
        ' Links the sequence and adds this trigger to its secondary executors. Load tells this
        ' case apart by checking seq.Executor.
        SetExecutee(seq, False)
        seq.AddSecondaryExecutor(Me)
    End Sub

    Public Sub RemoveFromExecutees()
        Dim seq As Sequence = TryCast(Executee, Sequence)
        If seq Is Nothing Then
            Return
        End If
        ' Removes both the primary link and the secondary link before dropping the executee.
        RemoveFrom(seq)
        Executee = Nothing
    End Sub

    Protected Sub RemoveFrom(seq As Sequence)
        If seq.Executor Is Me Then
            seq.Executor = Nothing
        End If
        seq.RemoveSecondaryExecutor(Me)
    End Sub

    Public Overrides Function Duplicate(Optional newExecutor As IGoable = Nothing) As IGoable
        ' With no executee the duplicate gets Nothing as its executee. Its strategy's DoLoad and
        ' DoGo then do nothing.
        Dim duplicateExectuee As IGoable = Executee?.Duplicate()
        Return New PlaybackGoTrigger(_playback, newExecutor, duplicateExectuee, New IndependentExecutionStrategy(duplicateExectuee))
    End Function

    Public Overrides Function GetMotorSpeedScalingFactor() As Double
        ' Scales by the playback speed. For example, a Speed of 50 gives 0.5 and 100 gives 1.
        Return Playback.Speed / 100.0
    End Function
#End Region

#Region "Private Methods"
    Protected Overrides Function DoExecution() As Boolean
        If Not MyBase.DoExecution Then
            Return False
        End If
        Return True
    End Function

    Protected Overrides Function RecursivePreviousNodeSearchCriteriaMatch(other As BaseGoable) As Boolean
        Dim otherPlaybackGoTrigger As PlaybackGoTrigger = TryCast(other, PlaybackGoTrigger)
        If otherPlaybackGoTrigger Is Nothing Then
            Return False
        End If
        ' Matches on playback number rather than instance, so two Playback objects with the same
        ' number match.
        Return otherPlaybackGoTrigger.Playback.Number = _playback.Number
    End Function

    Protected Overrides Function CheckCriteria() As Boolean

        If Not MyBase.CheckCriteria Then
            Return False
        End If
        ' Beyond the base criteria, the playback must also report that it can execute a Go.
        Return _playback.CanExecuteGo()
    End Function

    Private Sub HandlePlaybackGoExecuted(sender As Playback)
        ' Every trigger on every playback receives this event. The three checks keep the load to
        ' this playback, to the armed trigger, and to the first Go after arming.
        If sender IsNot _playback Then
            Return
        End If
        If sender.ArmedPlaybackGoTrigger IsNot Me Then
            Return
        End If

        If _triggerHappened Then
            Return
        End If
        _triggerHappened = True
        _executionStrategy.DoLoad()
    End Sub
#End Region
End Class
End Namespace
