''' <summary>
''' A Sequence is the new name for what was formerly known as a "Cue". You might think of a sequence as a
''' "playback script". A playback script controls a number of sub-playbacks, a.k.a., a "cue". Cues contain
''' motor movements, whereas in contrast, Sequences contain scripts (or logic) to set up a series of actions
''' (i.e., playbacks) to execute.
''' </summary>
Public Class Sequence
    Inherits BaseMultiExecutorGoable
    Implements ISequence

#Region "Fields & Properties"
    ''' <summary>
    ''' This is a snapshot of the ordered steps, taken in Load. The child state roll-up reads
    ''' only this list, so steps added after Load are ignored until the next Load.
    ''' </summary>
    Private _runGoables As List(Of BaseGoable)
    Private _sequenceNumber As Integer = 0
    Private _countdownTimer As CountdownTimer
    Private _displayName As String
    Private _lastRunExecutor As IGoable = Nothing

    Public Overloads ReadOnly Property Children As GoableCollections.SequenceExecuteeCollection Implements ISequence.Children
        Get
            Return DirectCast(Me.Executees, GoableCollections.SequenceExecuteeCollection)
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return String.Format("Sequence #{0} ({1})", Me.SequenceNumber, Me.Guid)
        End Get
    End Property

    Public Overrides ReadOnly Property GroupingOrder As GoableGroupingOrder
        Get
            Return GoableGroupingOrder.Sequence
        End Get
    End Property

    Public Overridable Property SequenceNumber() As Integer Implements ISequence.SequenceNumber
        Get
            Return Me._sequenceNumber
        End Get
        Set(ByVal Value As Integer)
            If Value <> Me._sequenceNumber Then
                Me._sequenceNumber = Value
                Me.IsDirty = True
                Me.NotifyPropertyChanged("SequenceNumber")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The cue number is a decimal number that is derived from both the sequence and step numbers 
    ''' with the sequence number in the ones position and the step number in the tenths position.
    ''' </summary>
    Public Overridable ReadOnly Property CueNumber As Decimal Implements ISequence.CueNumber
        Get
            ' The head of this tree must be a Cue, because DirectCast throws on any other
            ' type.
            Dim headCue = DirectCast(Me.GetHead(), Cue)
            Return CDec(headCue.CueNumber)
        End Get
    End Property

    Public Overrides Property TotalTime As Double
        Get
            ' Only SequenceStep goables under this sequence are summed. For example, steps of
            ' 2.5 s and 4.0 s give 6.5 s, and no steps gives 0.
            Dim enumList As IEnumerable(Of SequenceStep) = Me.GetOrderedListOfGoables(Of SequenceStep)(Me)
            Return enumList.Sum(Function(sqStep) sqStep.TotalTime)
        End Get
        Set(ByVal Value As Double)
            ' The value is ignored. Assigning only raises a notification so bindings re-read
            ' the computed getter.
            Me.NotifyPropertyChanged("TotalTime")
        End Set
    End Property

    Public Overrides ReadOnly Property TimeRemaining As Double
        Get
            Return Me._countdownTimer.TimeRemaining
        End Get
    End Property

    Public Overloads Property DisplayName As String
        Get
            ' After a PlaybackGoTrigger has run this sequence, its name is shown instead of
            ' the stored name. Setting DisplayName then has no visible effect.
            Dim runTrigger = TryCast(Me.LastRunExecutor, Triggers.PlaybackGoTrigger)
            If runTrigger IsNot Nothing Then
                Return runTrigger.DisplayName
            Else
                Return Me._displayName
            End If
        End Get
        Set(ByVal Value As String)
            If Value <> Me._displayName Then
                Me._displayName = Value
                Me.NotifyPropertyChanged("DisplayName")
            End If
        End Set
    End Property

    Public Property LastRunExecutor As IGoable
        Get
            Return _lastRunExecutor
        End Get
        Set(value As IGoable)
            ' This compares references, so a different object that is equal still counts as a
            ' change.
            If _lastRunExecutor IsNot value Then
                _lastRunExecutor = value
                NotifyPropertyChanged("LastRunExecutor")
            End If
        End Set
    End Property
#End Region

#Region "Constructors"
    Public Sub New()
        Me.New(System.Guid.NewGuid())
    End Sub

    Public Sub New(ByVal guid As System.Guid)
        MyBase.New(New GoableCollections.SequenceExecuteeCollection(), guid)
        Me.State = New GoableStates.Idle(Me, New GoableStates.Strategies.GoableExecutorStrategy(Me))
        _runGoables = New List(Of BaseGoable)()
        _countdownTimer = New CountdownTimer(Me)
        ' The timer's TimeRemaining changes are re-raised as this sequence's own
        ' TimeRemaining.
        AddHandler _countdownTimer.PropertyChanged, AddressOf CountdownTimerChanged
    End Sub
#End Region

    ''' <summary>
    ''' Get the next available sequence number to be used. NOTE: This does not guarantee the
    ''' sequence number will never be duplicated. ONLY in the scenario that the UI gets the next
    ''' number and immediately uses it will we not have duplicate sequence numbers. Therefore,
    ''' the UI needs to properly use this function.
    ''' </summary>
    Public Function GetNextSequenceNumber() As Integer Implements ISequence.GetNextSequenceNumber
        'during unit testing, the Executor will be null, so just return sequence number 1
        If Executor Is Nothing Then Return 1

        ' Passing Nothing as the root searches every sequence, not only the ones under this
        ' one.
        Dim seqList = Me.GetOrderedListOfGoables(Of Sequence)(Nothing) 'use nothing to search ALL sequences
        If seqList.Count() = 0 Then
            Return 1
        Else
            ' If the last sequence in the ordered list is #4, this returns 5.
            Return seqList.Last().SequenceNumber + 1
        End If
    End Function

    Public Function AddNewSequenceStep() As SequenceStep Implements ISequence.AddNewSequenceStep
        Dim newStep As New SequenceStep()
        Me.Executees.Add(newStep)
        newStep.StepNumber = newStep.GetNextStepNumber()
        Return newStep
    End Function

    Public Function AddNewDelayTrigger() As Triggers.DelayTrigger Implements ISequence.AddNewDelayTrigger
        Dim newStep As New SequenceStep()
        ' The trigger, not the step, becomes the sequence's direct child. The step is reached
        ' through the trigger.
        Dim newTrigger = New Triggers.DelayTrigger(Me, newStep, New Triggers.IndependentExecutionStrategy(newStep))
        Me.Executees.Add(newTrigger)
        newStep.StepNumber = newStep.GetNextStepNumber()
        Return newTrigger
    End Function

    Public Function AddNewStateTrigger(watchGoable As IGoable) As Triggers.StateTrigger Implements ISequence.AddNewStateTrigger
        Dim newStep As New SequenceStep()
        Dim newTrigger = New Triggers.StateTrigger(watchGoable, Me, newStep, New Triggers.IndependentExecutionStrategy(newStep))
        Me.Executees.Add(newTrigger)
        newStep.StepNumber = newStep.GetNextStepNumber()
        Return newTrigger
    End Function

    Public Function AddNewPositionTrigger(motor As Motor) As Triggers.PositionTrigger Implements ISequence.AddNewPositionTrigger
        Dim newStep As New SequenceStep()
        Dim newTrigger = New Triggers.PositionTrigger(motor, Me, newStep, New Triggers.IndependentExecutionStrategy(newStep))
        Me.Executees.Add(newTrigger)
        newStep.StepNumber = newStep.GetNextStepNumber()
        Return newTrigger
    End Function

    Public Overrides Sub Load()
        'define order of goables running in the run goables
        Me._runGoables.Clear()
        ' The list is cleared first so that a repeated Load does not append the same steps
        ' twice.
        _runGoables.AddRange(Me.GetOrderedListOfGoables(Of SequenceStep)(Me))
        MyBase.Load()
    End Sub

    ''' <summary>
    ''' Take all sequence steps and renumber them in order of current position.
    ''' </summary>
    Public Sub RenumberSteps() Implements ISequence.RenumberSteps
        Dim stepList = Me.GetOrderedListOfGoables(Of SequenceStep)(Me)

        For idx = 0 To stepList.Count() - 1
            Dim sqStep As SequenceStep = stepList(idx)
            ' Numbering is 1-based in list order, so four steps become 1, 2, 3 and 4.
            sqStep.StepNumber = idx + 1
        Next
    End Sub

    ''' <summary>
    ''' Moving a goable means we want to remove it from it's existing parent and make it a child
    ''' of the sub-playback's parent. In Sequence's case, move a SequenceStep to Sequence. This
    ''' function is always called on the Sequence that needs to accept the step.
    ''' </summary>
    ''' <param name="goable"></param>
    Public Overrides Sub MoveGoableToMe(ByVal goable As IGoable)
        MyBase.MoveGoableToMe(goable)
        ' The accepted step gets a number that matches its new position.
        Me.RenumberSteps()
    End Sub

    Public Sub MoveToFirstStep(ByVal movingStep As SequenceStep) Implements ISequence.MoveToFirstStep
        If movingStep.Executor Is Me Then Return 'is already top-level step

        'remove the step itself from its parent and make the step a child of the sequence
        Dim trigger = TryCast(movingStep.Executor, Triggers.BaseTrigger)
        ' Only a step hanging under a trigger is moved. A step under any other executor is
        ' left where it is.
        If trigger IsNot Nothing Then
            'but first copy over its children...
            Dim children = movingStep.Executees.OfType(Of Triggers.BaseTrigger)().ToList()
            For Each child In children
                movingStep.Executees.Remove(child)
                trigger.Executor.Executees.Add(child)
            Next
            trigger.Executor.Executees.Remove(movingStep)
            trigger.Unlink()

            'need to stop using the goable in order to maintain it's existing time counter variable
            Dim firstGoable = Me.Children.FirstOrDefault()
            If firstGoable IsNot Nothing Then
                ' The old first child is taken out here and hung under a new delay trigger, so
                ' it now runs after the moved step.
                Me.Children.Remove(firstGoable)
                Me.Children.Add(movingStep)

                'create a delay trigger between the step and existing first element of the sequence
                Dim delayTrigger = New Triggers.DelayTrigger(movingStep, firstGoable, New Triggers.IndependentExecutionStrategy(firstGoable))
                movingStep.Children.Add(delayTrigger)

                RenumberSteps()
                'renumbering the steps doesn't trigger the timestep display to re-render
                Dim cue = TryCast(Me.GetHead(), Cue)
                If cue IsNot Nothing Then cue.UpdateAllMotorMovementTimes()
            Else
                Me.Children.Add(movingStep)
                RenumberSteps()
            End If
        End If
    End Sub

    Public Overrides Sub CopyFrom(ByVal otherGoable As IGoable)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Function Duplicate(Optional newExecutor As IGoable = Nothing) As IGoable
        ' The copy gets a new Guid but the same SequenceNumber. Each child is duplicated with
        ' the copy as its executor.
        Dim retVal As New Sequence()
        retVal.SequenceNumber = Me.SequenceNumber
        For Each child In Me.Executees
            Dim newChild = child.Duplicate(retVal)
            newChild.Executor = retVal
            retVal.Executees.Add(newChild)
        Next
        Return retVal
    End Function

    Public Overrides Function GetTotalTimeFromCurrentPosition() As Double
        Dim enumList As IEnumerable(Of SequenceStep) = Me.GetOrderedListOfGoables(Of SequenceStep)(Me)
        If enumList.Count() = 0 Then Return 0.0
        ' Only the first step counts from its current position, and the rest count in full.
        ' For example, 3 s left plus steps of 5 s and 2 s gives 10 s.
        Dim firstTime = enumList.First().GetTotalTimeFromCurrentPosition()
        Dim totalStepTime = enumList.Skip(1).Sum(Function(sqStep) sqStep.TotalTime)
        Return firstTime + totalStepTime
    End Function

    Public Overrides Sub UpdateTimeRemaining()
        MyBase.UpdateTimeRemaining()
        Me._countdownTimer.UpdateCountdown()
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("Sequence {0}", Me.Guid)
    End Function

    Protected Overrides Function RecursivePreviousNodeSearchCriteriaMatch(ByVal other As BaseGoable) As Boolean
        Return True 'always stop at the first node found
    End Function

    ''' <summary>
    ''' If running, never update run state or else we lose our countdown timer position.
    ''' </summary>
    Protected Overrides Sub CalculateState()
        If Not Me.State.IsRunning Then
            MyBase.CalculateState()

            ' Inactive children are skipped in every check. An empty child list, or one where
            ' every child is inactive, therefore passes all three checks in turn.
            If Me.Executees.All(Function(child) child.State.IsRunning Or child.State.IsInactive) Then
                Me.State.EndGo()
            End If
            If Me.Executees.All(Function(child) child.State.IsLoaded Or child.State.IsInactive) Then
                Me.State.EndLoad()
            End If
            If Me.Executees.All(Function(child) child.State.IsIdle Or child.State.IsInactive) Then
                Me.State.EndIdle()
            End If
        End If
    End Sub

    Protected Overrides Sub ChildStateChanged(ByVal sender As IGoable)
        ' An idle or inactive sequence ignores its children's state changes.
        If Not Me.State.IsIdle AndAlso Not Me.State.IsInactive Then
            Me.CalculateStateForAllChildren()
        End If
    End Sub

    Protected Overrides Sub ChildAdded(ByVal child As IGoable)
        MyBase.ChildAdded(child)
        ' This keeps the child's Executor pointing here no matter which path added it.
        child.Executor = Me
    End Sub

    Protected Overrides Sub ChildRemoved(ByVal child As IGoable)
        MyBase.ChildRemoved(child)
        child.Executor = Nothing
    End Sub

    ''' <summary>
    ''' Calculate the run state for this node, depending on the collective state of its children
    ''' </summary>
    Private Sub CalculateStateForAllChildren()
        ' Before the first Load the list is empty, so child changes leave the state untouched.
        If Me._runGoables.Count() = 0 Then
            Return
        End If

        ' The fault check does not return early, so the complete, idle and unload checks below
        ' still run after it.
        If Me._runGoables.Any(Function(child) child.State.IsFaulted) Then
            Me.State.EndFault()
        End If

        If Me._runGoables.All(Function(child) child.State.IsComplete Or child.State.IsInactive) Then
            Me.State.EndComplete()
        End If

        If Me._runGoables.All(Function(child) child.State.IsIdle Or child.State.IsInactive) Then
            Me.State.EndIdle()
        End If

        If Me._runGoables.All(Function(child) child.State.IsIdle Or child.State.IsInactive) Then
            Me.State.EndUnload()
        End If
    End Sub

    Private Sub CountdownTimerChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Only TimeRemaining is forwarded from the timer.
        If e.PropertyName = "TimeRemaining" Then Me.NotifyPropertyChanged("TimeRemaining")
    End Sub
End Class
