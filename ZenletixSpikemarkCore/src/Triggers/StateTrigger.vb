' Loads the executee when another goable, the watched one, reaches a chosen state. The WatchGoable
' setter moves the CalculatingState subscription to the new goable. The handler acts while the
' trigger is running and has not yet fired. It works out the watched goable's state without this
' trigger's own part, compares it with WatchState, and loads through the strategy. WatchGoableGuid
' holds a reference to resolve later, which RelinkWatchGoable finds among the head's descendants.
' Duplicate points the copy at the duplicated executor, or at a matching movement inside it, when
' one applies.
Imports System.Linq
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore.GoableCollections
Imports Zenletix.SpikemarkCore.GoableStates

Namespace Triggers
Public Class StateTrigger
    Inherits BaseTrigger

#Region "Class Data"
    ''' <summary>
    ''' A goable Guid that has not been resolved yet. RelinkWatchGoable clears it once the goable is
    ''' found.
    ''' </summary>
    Private _WatchGoableGuid As Guid
    Private _watchGoable As IGoable
    ''' <summary>
    ''' Defaults to Complete, so a new trigger waits for the watched goable to finish.
    ''' </summary>
    Private _watchState As StateTriggerStates = StateTriggerStates.Complete

#End Region

#Region "Constructors"
    Public Sub New(guid As Guid, executionStrategy As BaseTriggerExecutionStrategy)

        MyBase.New(guid, executionStrategy, New TriggerExecuteeCollection())
    End Sub

    Public Sub New(goableToWatch As IGoable, newExecutor As IGoable, newExecutee As IGoable)
        MyBase.New(newExecutor, newExecutee, New TriggerExecuteeCollection())
        WatchGoable = goableToWatch
    End Sub

    Public Sub New(goableToWatch As IGoable, newExecutor As IGoable, newExecutee As IGoable, newStrategy As BaseTriggerExecutionStrategy)
        MyBase.New(newExecutor, newExecutee, newStrategy, New TriggerExecuteeCollection())
        WatchGoable = goableToWatch
    End Sub
#End Region

#Region "Enums"
    ''' <summary>
    ''' Each member maps to exactly one Is* test on the watched goable's state in
    ''' HandleGoableCalculatingState.
    ''' </summary>
    Public Enum StateTriggerStates
        Inactive
        Idle
        Loaded
        PartiallyLoaded
        Running
        Complete
        Faulted
    End Enum
#End Region

#Region "Properties"
    Public Shadows ReadOnly Property Children As TriggerExecuteeCollection
        Get
            Return DirectCast(Executees, TriggerExecuteeCollection)
        End Get
    End Property

    Property WatchGoableGuid As Guid
        Set(value As Guid)
            ' A plain store with no dirty flag and no notification. Linking happens only in
            ' RelinkWatchGoable.
            _WatchGoableGuid = value
        End Set
        Get
            Return _WatchGoableGuid
        End Get
    End Property

    Property WatchGoable As IGoable
        Set(value As IGoable)
            If _watchGoable IsNot value Then
                If _watchGoable IsNot Nothing Then
                    ' Unsubscribes from the replaced goable so its state calculations stop
                    ' reaching this trigger.
                    RemoveHandler _watchGoable.CalculatingState, AddressOf HandleGoableCalculatingState
                End If
                _watchGoable = value
                If _watchGoable IsNot Nothing Then
                    AddHandler _watchGoable.CalculatingState, AddressOf HandleGoableCalculatingState
                End If
                IsDirty = True
                NotifyPropertyChanged(NameOf(WatchGoable))
                RaiseTreeIsUpdatingEvent()
            End If
        End Set
        Get
            Return _watchGoable
        End Get
    End Property

    Property WatchState As StateTriggerStates
        Set(value As StateTriggerStates)
            If _watchState = value Then Return
            _watchState = value
            IsDirty = True
            NotifyPropertyChanged(NameOf(WatchState))
            RaiseTreeIsUpdatingEvent()
        End Set
        Get
            Return _watchState
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            ' The state name is suffixed with "s". For example, Complete reads "<goable> Completes
            ' Trigger (<guid>)".
            Return $"{WatchGoable} {WatchState}s Trigger ({Guid})"
        End Get
    End Property

    Public Overrides Property TotalTime As Double
        Set(value As Double)
            'Do Nothing
        End Set
        Get
            ' Only a Complete watch has a duration. It equals the executor's total time calculated
            ' without this trigger, and every other watch state reports 0.
            If WatchState = StateTriggerStates.Complete And Executor IsNot Nothing Then
                Return Executor.CalculateTotalTimeWithoutChild(Me)
            Else
                Return 0
            End If
        End Get
    End Property
#End Region

#Region "Public Methods"
    Public Overrides Function ShouldBeRemovedByStagehand(stagehand As Stagehand) As Boolean
        ' Delegates to the watched goable. With no watched goable set yet, the trigger is not removed.
        Return WatchGoable IsNot Nothing AndAlso WatchGoable.ShouldBeRemovedByStagehand(stagehand)
    End Function

    Public Overrides Sub CopyFrom(otherGoable As IGoable)
        Dim otherStateTrigger As StateTrigger = TryCast(otherGoable, StateTrigger)
        If otherStateTrigger Is Nothing Then
            Return
        End If
        ' Copies only WatchState. The watched goable is left as it is.
        WatchState = otherStateTrigger.WatchState
    End Sub

    Public Overrides Function Duplicate(Optional newExecutor As IGoable = Nothing) As IGoable
        Dim watch As IGoable = WatchGoable
        ' When the watched goable is the executor being duplicated, the copy watches the new
        ' executor, which may be Nothing.
        If WatchGoable Is Executor Then
            watch = newExecutor
        Else
            Dim moveGoable As Movements.Movement = TryCast(WatchGoable, Movements.Movement)
            If moveGoable IsNot Nothing Then
                If newExecutor IsNot Nothing Then
                    ' Takes the first Movement among the new executor's executees that drives the
                    ' same Stagehand. If none is found, or newExecutor is Nothing, the original
                    ' goable stays watched.
                    Dim moveExecutor As IGoable = newExecutor.Executees.FirstOrDefault(Function(goable) TypeOf goable Is Movements.Movement AndAlso DirectCast(goable, Movements.Movement).Stagehand Is moveGoable.Stagehand)
                    If moveExecutor IsNot Nothing Then
                        watch = moveExecutor
                    End If
                End If
            End If
            'A reference tied to another goable that does not have 
            'a loaded copy in the current context should be kept the same
        End If
        Dim duplicateExectuee As IGoable = Executee.Duplicate()
        ' Built with the remapped watch target. WatchState is applied through its setter in the
        ' initializer.
        Return New StateTrigger(watch, newExecutor, duplicateExectuee, New IndependentExecutionStrategy(duplicateExectuee)) With {.WatchState = WatchState}
    End Function

    Public Sub RelinkWatchGoable()
        If WatchGoableGuid = Guid.Empty Then
            Return
        End If
        ' Searches every BaseGoable under the head for the stored Guid. When nothing matches, the
        ' Guid is kept so a later call can try again.
        Dim foundGoable As BaseGoable = GetHead.GetChildrenOfType(Of BaseGoable)().FirstOrDefault(Function(goable) goable.Guid = WatchGoableGuid)
        If foundGoable Is Nothing Then
            Return
        End If
        WatchGoable = foundGoable
        ' Clearing the stored Guid after a successful link makes later calls return at once.
        WatchGoableGuid = Guid.Empty
    End Sub

#End Region

#Region "Private Methods"
    Protected Overrides Function RecursivePreviousNodeSearchCriteriaMatch(other As BaseGoable) As Boolean
        Dim otherStateTrigger As StateTrigger = TryCast(other, StateTrigger)
        If otherStateTrigger Is Nothing Then
            Return False
        End If
        ' Two state triggers match when they watch the same goable instance, whatever states they
        ' wait for.
        Return otherStateTrigger.WatchGoable Is _watchGoable
    End Function

    Private Sub HandleGoableCalculatingState(sender As IGoable)

        If Not State.IsRunning Then
            Return
        End If

        ' Once fired, further state calculations are ignored.
        If _triggerHappened Then
            Return
        End If

        ' The state is calculated without this trigger, which can be a child of the watched
        ' goable, as when it watches its own executor. When that calculation gives Nothing, the
        ' plain State is used.
        Dim goableState As BaseGoableState = WatchGoable.CalculateStateWithOutChild(Me)
        If goableState Is Nothing Then
            goableState = WatchGoable.State
        End If

        ' Exact match only. For example, a PartiallyLoaded watch needs IsPartiallyLoaded, and a
        ' goable that reports only IsLoaded does not fire it.
        Select Case WatchState
            Case StateTriggerStates.Inactive
                If goableState.IsInactive Then
                    _triggerHappened = True
                End If
            Case StateTriggerStates.Idle
                If goableState.IsIdle Then
                    _triggerHappened = True
                End If

            Case StateTriggerStates.Loaded
                If goableState.IsLoaded Then
                    _triggerHappened = True
                End If

            Case StateTriggerStates.PartiallyLoaded
                If goableState.IsPartiallyLoaded Then
                    _triggerHappened = True
                End If
            Case StateTriggerStates.Running
                If goableState.IsRunning Then
                    _triggerHappened = True
                End If
            Case StateTriggerStates.Complete
                If goableState.IsComplete Then
                    _triggerHappened = True
                End If

            Case StateTriggerStates.Faulted
                If goableState.IsFaulted Then
                    _triggerHappened = True
                End If
        End Select


        ' Loads through the strategy unless _executedGoable is already set.
        If _triggerHappened And Not _executedGoable Then
            _executionStrategy.DoLoad()
        End If
    End Sub
#End Region

End Class
End Namespace
