Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore.GoableCollections
Imports Zenletix.SpikemarkCore.GoableStates

Namespace Triggers
''' <summary>
''' Base of the goables that start another goable when something happens. The trigger hangs
''' under its Executor and holds one Executee (a step or a sequence). It fires when its own
''' criteria are met: the execution strategy then loads the executee, and once the executee is
''' loaded the strategy starts it. The trigger completes when its executee completes.
''' </summary>
Public MustInherit Class BaseTrigger
    Inherits BaseGoable

#Region "Class Data"
    Protected _executionStrategy As BaseTriggerExecutionStrategy
    ''' <summary>
    ''' Set by a subclass when its event has happened. Load and ResetState clear it.
    ''' </summary>
    Protected _triggerHappened As Boolean = False
    ''' <summary>
    ''' Set once the executee has been started, so it is started only once per load.
    ''' </summary>
    Protected _executedGoable As Boolean = False
    Private _executee As IGoable
    ''' <summary>
    ''' Loaded hands an unload to the TriggerStrategy, which calls back into Unload.
    ''' </summary>
    Private _isUnloading As Boolean = False
    Private ReadOnly _andTriggers As New List(Of BaseTrigger)
    Private ReadOnly _orTriggers As New List(Of BaseTrigger)
#End Region

#Region "Constructors"
    Public Sub New(guid As Guid, executionStrategy As BaseTriggerExecutionStrategy, executees As IGoableCollection)
        MyBase.New(executees, guid)
        _executionStrategy = executionStrategy
        State = New Idle(Me, New Strategies.TriggerStrategy(Me))
    End Sub

    Public Sub New(newExecutor As IGoable, newExecutee As IGoable, executees As IGoableCollection)
        Me.New(newExecutor, newExecutee, New IndependentExecutionStrategy(newExecutee), executees)
    End Sub

    Public Sub New(newExecutor As IGoable, newExecutee As IGoable, newStrategy As BaseTriggerExecutionStrategy, executees As IGoableCollection)
        Me.New(Guid.NewGuid, newStrategy, executees)
        Executor = newExecutor
        Executee = newExecutee
    End Sub
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property GroupingOrder As GoableGroupingOrder
        Get
            Return GoableGroupingOrder.Trigger
        End Get
    End Property

    ''' <summary>
    ''' The goable this trigger starts. Setting it makes this trigger the goable's executor.
    ''' </summary>
    Public Property Executee As IGoable
        Get
            Return _executee
        End Get
        Set(value As IGoable)
            SetExecutee(value, True)
        End Set
    End Property

    Public ReadOnly Property StrategyType As String
        Get
            If _executionStrategy Is Nothing Then Return ""
            Return _executionStrategy.StrategyType
        End Get
    End Property

    ''' <summary>
    ''' Triggers that must all have happened as well before the executee is started.
    ''' </summary>
    Public ReadOnly Property AndTriggers As List(Of BaseTrigger)
        Get
            Return _andTriggers
        End Get
    End Property

    ''' <summary>
    ''' Triggers any one of which counts as this trigger having happened.
    ''' </summary>
    Public ReadOnly Property OrTriggers As List(Of BaseTrigger)
        Get
            Return _orTriggers
        End Get
    End Property

    Public ReadOnly Property TriggerHappened As Boolean
        Get
            Return _triggerHappened OrElse _orTriggers.Any(Function(trig) trig.TriggerHappened)
        End Get
    End Property
#End Region

#Region "Public Methods"
    Public Overrides Sub Load()
        ' Idle hands the load to the TriggerStrategy, which calls back in here while partially
        ' loaded; that call has nothing more to do.
        If State.IsPartiallyLoaded Then Return
        _triggerHappened = False
        _executedGoable = False
        For Each trig In _andTriggers.Concat(_orTriggers)
            trig.Load()
        Next
        MyBase.Load()
        State.EndLoad()
    End Sub

    Public Overrides Sub Unload()
        If _isUnloading Then Return
        _isUnloading = True
        Try
            For Each trig In _andTriggers.Concat(_orTriggers)
                trig.Unload()
            Next
            MyBase.Unload()
            State.EndUnload()
            ' What this trigger loaded is unloaded with it, unless it is already running.
            If _executee IsNot Nothing AndAlso Not _executee.State.IsRunning Then _executee.Unload()
        Finally
            _isUnloading = False
        End Try
    End Sub

    ''' <summary>
    ''' Starts watching: the state's TriggerStrategy calls DoTriggerGo.
    ''' </summary>
    Public Overrides Sub Go()
        For Each trig In _andTriggers.Concat(_orTriggers)
            trig.Go()
        Next
        MyBase.Go()
    End Sub

    ''' <summary>
    ''' The trigger is now running and waits for its event.
    ''' </summary>
    Public Overridable Sub DoTriggerGo()
        State.EndGo()
    End Sub

    Public Overrides Sub SoftStop()
        For Each trig In _andTriggers.Concat(_orTriggers)
            trig.SoftStop()
        Next
        MyBase.SoftStop()
    End Sub

    Public Overrides Sub ResetState()
        _triggerHappened = False
        _executedGoable = False
        State = New Idle(Me, New Strategies.TriggerStrategy(Me))
        MyBase.ResetState()
    End Sub

    ''' <summary>
    ''' Takes the and- and or-triggers of another trigger as copies.
    ''' </summary>
    Public Sub CopyBooleanTriggersFrom(otherTrigger As BaseTrigger)
        _andTriggers.Clear()
        _orTriggers.Clear()
        For Each trig In otherTrigger.AndTriggers
            _andTriggers.Add(DirectCast(trig.Duplicate(Me), BaseTrigger))
        Next
        For Each trig In otherTrigger.OrTriggers
            _orTriggers.Add(DirectCast(trig.Duplicate(Me), BaseTrigger))
        Next
    End Sub

    ''' <summary>
    ''' Puts another trigger in this one's place: it takes over the executor and the executee.
    ''' </summary>
    Public Sub ReplaceWithNewTrigger(newTrigger As BaseTrigger)
        Dim myExecutor As IGoable = Executor
        Dim myExecutee As IGoable = Executee
        Unlink()
        newTrigger.Executee = myExecutee
        If myExecutor IsNot Nothing Then
            myExecutor.Executees.Remove(Me)
            myExecutor.Executees.Add(newTrigger)
            newTrigger.Executor = myExecutor
        End If
    End Sub

    ''' <summary>
    ''' Lets go of the executee without touching the executor.
    ''' </summary>
    Public Sub Unlink()
        SetExecutee(Nothing, True)
    End Sub
#End Region

#Region "Protected Methods"
    ''' <summary>
    ''' Makes goable the executee. With setExecutor the goable also takes this trigger as its
    ''' executor; without it the goable keeps its own executor.
    ''' </summary>
    Protected Sub SetExecutee(goable As IGoable, setExecutor As Boolean)
        If goable Is _executee Then Return
        If _executee IsNot Nothing Then
            Dim oldExecutee As IGoable = _executee
            _executee = Nothing
            Executees.Remove(oldExecutee)
            If oldExecutee.Executor Is Me Then oldExecutee.Executor = Nothing
        End If
        _executee = goable
        If goable IsNot Nothing Then
            If Not Executees.Contains(goable) Then Executees.Add(goable)
            If setExecutor Then goable.Executor = Me
        End If
        ' An independent strategy acts on the executee, so it follows it.
        If TypeOf _executionStrategy Is IndependentExecutionStrategy OrElse _executionStrategy Is Nothing Then
            _executionStrategy = New IndependentExecutionStrategy(goable)
        End If
        NotifyPropertyChanged("Executee")
        RaiseTreeIsUpdatingEvent()
    End Sub

    ''' <summary>
    ''' True when this trigger (and all its and-triggers) has happened and the executee is
    ''' loaded and not yet started.
    ''' </summary>
    Protected Overridable Function CheckCriteria() As Boolean
        If _executedGoable Then Return False
        If Not TriggerHappened Then Return False
        If Not _andTriggers.All(Function(trig) trig.TriggerHappened) Then Return False
        Return _executionStrategy IsNot Nothing AndAlso _executionStrategy.IsLoaded()
    End Function

    ''' <summary>
    ''' Starts the executee when the criteria are met. Returns whether it was started.
    ''' </summary>
    Protected Overridable Function DoExecution() As Boolean
        If Not CheckCriteria() Then Return False
        _executedGoable = True
        ActivityLog.LogInfo(Me, $"Executing {Executee}")
        _executionStrategy.DoGo()
        Return True
    End Function

    Protected Overrides Sub HandleExecutorStateChange()
        ' A faulted or idled executor stops a trigger that has not fired yet.
        If Executor Is Nothing OrElse Not State.IsRunning OrElse _executedGoable Then Return
        If Executor.State.IsFaulted OrElse Executor.State.IsIdle Then State.EndIdle()
    End Sub

    ''' <summary>
    ''' Follows the executee: a loaded executee is started once the trigger has happened, and the
    ''' trigger completes or faults with it.
    ''' </summary>
    Protected Overrides Sub CalculateState()
        MyBase.CalculateState()
        If _executee Is Nothing Then Return
        If _executee.State.IsLoaded Then DoExecution()
        If Not State.IsRunning OrElse Not _executedGoable Then Return
        If _executee.State.IsComplete Then
            State.EndComplete()
        ElseIf _executee.State.IsFaulted Then
            State.EndFault()
        End If
    End Sub

    ''' <summary>
    ''' The base copies the and- and or-triggers; subclasses copy their own settings.
    ''' </summary>
    Public Overrides Sub CopyFrom(otherGoable As IGoable)
        Dim otherTrigger As BaseTrigger = TryCast(otherGoable, BaseTrigger)
        If otherTrigger Is Nothing Then Return
        CopyBooleanTriggersFrom(otherTrigger)
    End Sub

    ''' <summary>
    ''' By default a previous-node search matches triggers of the same kind.
    ''' </summary>
    Protected Overrides Function RecursivePreviousNodeSearchCriteriaMatch(other As BaseGoable) As Boolean
        Return other IsNot Nothing AndAlso other.GetType() Is Me.GetType()
    End Function

    Public Overrides Function CalculateTotalTimeWithoutChild(childToIgnore As IGoable) As Double
        If childToIgnore Is _executee OrElse _executee Is Nothing Then Return TotalTime
        Return TotalTime + _executee.TotalTime
    End Function
#End Region

    Public Overrides Function ToString() As String
        Return Name
    End Function

End Class
End Namespace
