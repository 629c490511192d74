' Models one step of a sequence as a goable node whose executees run together: movements, actions
' and triggers, where each trigger owns the next step it starts. Motion and timing properties push
' a value to every child on set and combine the children's values on get: the lowest for motion
' values, the highest for times. The Add* factories append new children. MoveStepToMe,
' MergeStepIntoMe and DuplicateAndAddToMe rewire the step and trigger tree, then renumber the
' owning Sequence and refresh the owning Cue's motor movement times. The step's own state is
' derived from its children's states by CalculateState and CalculateStateWithOutChild.
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore.GoableCollections
Imports Zenletix.SpikemarkCore.GoableStates
Imports Zenletix.SpikemarkCore.GoableStates.Strategies
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.SpikemarkActions
Imports Zenletix.SpikemarkCore.Triggers

Public Class SequenceStep
    Inherits BaseGoable


    ''' <summary>
    ''' A new step reports number 0 until a caller assigns one, for example through
    ''' GetNextStepNumber or a Sequence renumber.
    ''' </summary>
    Private _stepNumber As Integer = 0

    ''' <summary>
    ''' Builds a step with a fresh Guid through the Guid overload, so both constructors share one
    ''' setup.
    ''' </summary>
    Public Sub New()
        Me.New(Guid.NewGuid)
    End Sub

    Public Sub New(ByVal guid As Guid)
        ' The executee collection is a SequenceStepExecuteeCollection, which is why the Children
        ' cast below always succeeds.
        MyBase.New(New SequenceStepExecuteeCollection, guid)

        ' A step starts Idle, with an executor strategy bound to itself.
        State = New Idle(Me, New GoableExecutorStrategy(Me))
    End Sub

    Public ReadOnly Property Children() As SequenceStepExecuteeCollection
        Get
            ' Same collection as Executees, typed as the step-specific collection.
            Return CType(Me.Executees, SequenceStepExecuteeCollection)
        End Get
    End Property

    Public Property StepNumber() As Integer
        Get
            Return _stepNumber
        End Get
        Set(ByVal value As Integer)
            ' An unchanged value returns early, so the step is not marked dirty and no change
            ' notification is raised.
            If value = _stepNumber Then Exit Property

            _stepNumber = value

            ' Dirty flag
            IsDirty = True

            NotifyPropertyChanged("StepNumber")
        End Set
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            ' For example, step 3 reads "step #3 (" followed by its Guid and ")".
            Return $"step #{_stepNumber} ({Guid})"
        End Get
    End Property

    Public Overrides ReadOnly Property GroupingOrder() As GoableGroupingOrder
        Get
            Return GoableGroupingOrder.SequenceStep
        End Get
    End Property

    Public Property Acceleration() As Double
        Get
            ' An empty step reports 0 acceleration.
            If Me.Executees.Count < 1 Then Return 0

            Dim lowestAcceleration As Double = Double.MaxValue

            Dim child As IMotionParameters

            ' Only children that implement IMotionParameters count. With accelerations 2.0 and 1.5
            ' and one non-motion child, the result is 1.5.
            For Each childMotor As IGoable In Me.Executees
                child = TryCast(childMotor, IMotionParameters)
                If child Is Nothing Then Continue For

                lowestAcceleration = Math.Min(lowestAcceleration, child.Acceleration)
            Next

            ' If no child implements IMotionParameters, the minimum stays at Double.MaxValue, and
            ' Nothing for a Double yields 0.
            If lowestAcceleration >= Double.MaxValue Then Return Nothing
            Return lowestAcceleration
        End Get
        Set(ByVal value As Double)
            ' Writes the same acceleration to every motion-capable child and skips the others; no
            ' notification is raised for the step itself.
            For Each chidMotor As IGoable In Me.Executees
                Dim child As IMotionParameters = TryCast(chidMotor, IMotionParameters)
                If child Is Nothing Then Continue For

                child.Acceleration = value
            Next
        End Set
    End Property

    Public Property Deceleration() As Double
        Get
            ' Works like Acceleration: it is 0 when empty or when no child has motion parameters,
            ' and otherwise the lowest child deceleration.
            If Me.Executees.Count < 1 Then Return 0

            Dim lowestDeceleration As Double = Double.MaxValue

            Dim child As IMotionParameters

            For Each childMotor As IGoable In Me.Executees
                child = TryCast(childMotor, IMotionParameters)
                If child Is Nothing Then Continue For

                lowestDeceleration = Math.Min(lowestDeceleration, child.Deceleration)
            Next

            If lowestDeceleration >= Double.MaxValue Then Return Nothing
            Return lowestDeceleration
        End Get
        Set(ByVal value As Double)
            For Each chidMotor As IGoable In Me.Executees
                Dim child As IMotionParameters = TryCast(chidMotor, IMotionParameters)
                If child Is Nothing Then Continue For

                child.Deceleration = value
            Next
        End Set
    End Property

    Public Property Speed() As Double
        Get
            ' Works like Acceleration: it is 0 when empty or when no child has motion parameters,
            ' and otherwise the lowest child speed.
            If Me.Executees.Count < 1 Then Return 0

            Dim lowestSpeed As Double = Double.MaxValue

            Dim child As IMotionParameters

            For Each childMotor As IGoable In Me.Executees
                child = TryCast(childMotor, IMotionParameters)
                If child Is Nothing Then Continue For

                lowestSpeed = Math.Min(lowestSpeed, child.Speed)
            Next

            If lowestSpeed >= Double.MaxValue Then Return Nothing
            Return lowestSpeed
        End Get
        Set(ByVal value As Double)
            For Each chidMotor As IGoable In Me.Executees
                Dim child As IMotionParameters = TryCast(chidMotor, IMotionParameters)
                If child Is Nothing Then Continue For

                child.Speed = value
            Next
        End Set
    End Property

    Public Overrides Property AccelRampTime() As Double
        Get
            ' Children run together, so the step's ramp time is the longest child's. Prepending 0
            ' keeps Max from throwing on an empty step and floors the result at 0; children at 1.5
            ' and 2.0 give 2.0.
            Return (Me.Executees.Select(Function(child) child.AccelRampTime).Prepend(0)).Max
        End Get
        Set(ByVal value As Double)
            ' Values within 0.001 of zero are ignored, so children keep their ramp times and no
            ' notification fires.
            If Doubles.AreEqual(0, value, 0.001) Then Return

            For Each child As IGoable In Me.Executees
                child.AccelRampTime = value
            Next

            NotifyPropertyChanged("AccelRampTime")
        End Set
    End Property

    Public Overrides Property DecelRampTime() As Double
        Get
            Return (Me.Executees.Select(Function(child) child.DecelRampTime).Prepend(0)).Max
        End Get
        Set(ByVal value As Double)
            ' As with AccelRampTime, a near-zero value leaves children untouched.
            If Doubles.AreEqual(0, value, 0.001) Then Return

            For Each child As IGoable In Me.Executees
                child.DecelRampTime = value
            Next

            NotifyPropertyChanged("DecelRampTime")
        End Set
    End Property

    Public Overrides Property TotalTime() As Double
        Get
            ' The step lasts as long as its longest child. The prepended 0 makes an empty step
            ' report 0 instead of throwing.
            Return (Me.Executees.Select(Function(child) child.TotalTime).Prepend(0)).Max
        End Get
        Set(ByVal value As Double)
            ' Unlike the ramp-time setters, any value, including 0, is written to every child.
            For Each child As IGoable In Me.Executees
                child.TotalTime = value
            Next

            NotifyPropertyChanged("TotalTime")
        End Set
    End Property

    Public Overrides ReadOnly Property TimeRemaining() As Double
        Get
            ' Time remaining is that of the slowest child still running, floored at 0.
            Return (Me.Executees.Select(Function(child) child.TimeRemaining).Prepend(0)).Max
        End Get
    End Property

    Public Overrides Sub Load()
        ' All is true on an empty collection, so a step with no children, or with only inactive
        ' ones, jumps straight to Loaded. Otherwise the current state object handles the load.
        If Me.Children.All(Function(child) child.State.IsInactive) Then
            Me.State = New Loaded(Me, New GoableExecutorStrategy(Me))
            Return
        End If

        MyBase._state.BeginLoad()
    End Sub
    Public Overrides Sub Go()
        ' With nothing active to run, the step is set to Running and then to Complete at once, so
        ' it passes through both states rather than skipping to Complete.
        If Me.Children.All(Function(child) child.State.IsInactive) Then
            Me.State = New Running(Me, New GoableExecutorStrategy(Me))
            Me.State = New Complete(Me, New GoableExecutorStrategy(Me))
            Return
        End If

        MyBase.Go()
    End Sub

    '////////////////////
    ' ////// Movements /////
    '////////////////////
    Public Function AddNewMotorMovement(ByVal motor As Motor) As MotorMovement
        ' Each movement factory wraps the given device in a new movement, appends it as a child
        ' (ChildAdded then sets its executor to this step) and returns it so the caller can
        ' configure it.
        Dim newMotorMovement As New MotorMovement(motor)

        Me.Executees.Add(newMotorMovement)

        Return newMotorMovement
    End Function
    Public Function AddNewLockedGroupMovement(ByVal group As MotorGroup) As LockedGroupMovement
        Dim newGroupMovement As New LockedGroupMovement(group)

        Me.Executees.Add(newGroupMovement)

        Return newGroupMovement
    End Function
    Public Function AddNewFxMovement(ByVal fx As Fx) As Movements.FxMovement
        Dim fxm As New FxMovement(fx)

        Me.Executees.Add(fxm)

        Return fxm
    End Function
    Public Function AddNewMessengerMovement(ByVal messenger As Messenger) As MessengerMovement
        Dim newMessengerMovement As New MessengerMovement(messenger)

        Me.Executees.Add(newMessengerMovement)

        Return newMessengerMovement
    End Function
    Public Function AddNewOSCMovement(ByVal osc As OSCStagehand) As OSCMessengerMovement
        Dim oscMovement As New OSCMessengerMovement(osc)

        Me.Executees.Add(oscMovement)

        Return oscMovement
    End Function
    Public Function AddNewModbusWriteCoilMovement(ByVal modbus As ModbusEffect) As ModbusWriteCoilMovement
        Dim newModbusMovement As New ModbusWriteCoilMovement(modbus)

        Me.Executees.Add(newModbusMovement)

        Return newModbusMovement
    End Function

    Public Function AddNewGroupMovement(ByVal group As MotorGroup) As GroupMovement
        ' The constructor's second argument is passed as True here.
        Dim gm As New GroupMovement(group, True)

        Me.Executees.Add(gm)

        Return gm
    End Function


    ' /////////////////
    ' ///// Actions ////
    ' /////////////////

    Public Function AddNewMotorAction() As MotorUpdateAction
        ' Each action factory creates an unconfigured action and appends it; the caller fills it
        ' in through the returned reference.
        Dim ma As New MotorUpdateAction

        Me.Executees.Add(ma)

        Return ma
    End Function
    Public Function AddNewMotorMethodAction() As MotorMethodAction
        Dim ma As New MotorMethodAction

        Me.Executees.Add(ma)

        Return ma
    End Function
    Public Function AddNewPlaybackAction() As PlaybackUpdateAction
        Dim pa As New PlaybackUpdateAction

        Me.Executees.Add(pa)

        Return pa
    End Function
    Public Function AddMotorAction(ByVal action As MotorUpdateAction) As MotorUpdateAction
        ' An action that already sits somewhere under a SequenceStep is refused, and Nothing is
        ' returned instead of adding it twice.
        If action.GetExecutorOfType(Of SequenceStep)(action) IsNot Nothing Then Return Nothing

        ActivityLog.LogDebug(Me, "Wahoooooo we're adding a motor action!")

        Me.Executees.Add(action)

        Return action
    End Function
    Public Function AddMotorMethodAction(ByVal action As MotorMethodAction) As MotorMethodAction
        If action.GetExecutorOfType(Of SequenceStep)(action) IsNot Nothing Then Return Nothing

        ActivityLog.LogDebug(Me, "Wahoooooo we're adding a motor action!")

        Me.Executees.Add(action)

        Return action
    End Function
    Public Function AddPlaybackAction(ByVal action As PlaybackUpdateAction) As PlaybackUpdateAction
        If action.GetExecutorOfType(Of SequenceStep)(action) IsNot Nothing Then Return Nothing

        ActivityLog.LogDebug(Me, "Wahoooooo we're adding a motor action!")

        Me.Executees.Add(action)

        Return action
    End Function

    '//////////////////////////////////////////
    ' ////////////// Triggers ///////////////////
    '/////////////////////////////////////////

    Public Function AddNewDelayTrigger() As DelayTrigger
        ' Each trigger factory creates a new empty step for the trigger to start and gives it an
        ' independent execution strategy bound to that new step.
        Dim delayStep As New SequenceStep
        Dim newDelayTrigger As New DelayTrigger(Me, delayStep, New IndependentExecutionStrategy(delayStep))

        Me.Executees.Add(newDelayTrigger)

        ' The number is assigned only after the trigger is added, since GetNextStepNumber returns
        ' 1 for a step with no executor chain up to a Sequence.
        delayStep.StepNumber = delayStep.GetNextStepNumber

        Return newDelayTrigger
    End Function
    Public Function AddNewStateTrigger(ByVal watchGoable As IGoable) As StateTrigger
        Dim triggerStep As New SequenceStep
        Dim newStateTrigger As New StateTrigger(watchGoable, Me, triggerStep, New IndependentExecutionStrategy(triggerStep))

        Me.Executees.Add(newStateTrigger)

        triggerStep.StepNumber = triggerStep.GetNextStepNumber

        Return newStateTrigger
    End Function
    Public Function AddNewPositionTrigger(ByVal motor As Motor) As PositionTrigger
        Dim triggerStep As New SequenceStep
        Dim posTrigger As New PositionTrigger(motor, Me, triggerStep, New IndependentExecutionStrategy(triggerStep))

        Me.Executees.Add(posTrigger)

        triggerStep.StepNumber = triggerStep.GetNextStepNumber

        Return posTrigger
    End Function
    Public Function AddNewFxInputTrigger(ByVal fx As Fx) As FxInputTrigger
        Dim triggerStep As New SequenceStep
        Dim fxTrigger As New FxInputTrigger(fx, Me, triggerStep, New IndependentExecutionStrategy(triggerStep))

        Me.Executees.Add(fxTrigger)

        triggerStep.StepNumber = triggerStep.GetNextStepNumber

        Return fxTrigger
    End Function

    ''' <summary>
    ''' Numbers a step one past the last step of its Sequence. It falls back to 1 when there is no
    ''' executor, no owning Sequence or no steps.
    ''' </summary>
    Public Function GetNextStepNumber() As Integer
        If Me.Executor Is Nothing Then Return 1

        Dim parent As Sequence = Me.GetExecutorOfType(Of Sequence)(Me)
        If parent Is Nothing Then Return 1

        Dim orderedList = Me.GetOrderedListOfGoables(Of SequenceStep)(parent)
        If orderedList.Count < 1 Then Return 1

        ' The step may already be last in the ordered list. For example, with steps 1, 2 and a new
        ' one last, it takes the previous step's 2 and returns 3. If it is the only entry, it
        ' returns 1.
        If orderedList.Last Is Me Then
            If orderedList.Count < 2 Then Return 1

            Return orderedList(orderedList.Count - 2).StepNumber + 1

        End If

        Return orderedList.Last.StepNumber + 1

    End Function

    Public Overrides Sub CopyFrom(ByVal otherGoable As IGoable)
        Throw New NotImplementedException
    End Sub

    Public Overrides Function Duplicate(Optional ByVal newExecutor As IGoable = Nothing) As IGoable

        ' The copy gets a new Guid and step number 0, and each child is duplicated with the copy
        ' as its executor before being added to it.
        Dim stepCopy As New SequenceStep

        For Each childGoable As IGoable In Me.Executees
            Dim seqCopy As IGoable = childGoable.Duplicate(stepCopy)

            stepCopy.Executees.Add(seqCopy)
        Next

        Return stepCopy
    End Function
    Public Overrides Function GetTotalTimeFromCurrentPosition() As Double
        ' This guard is needed because Max throws on an empty collection.
        If Me.Executees.Count < 1 Then Return 0

        ' The step's remaining time is the largest remaining time among its children.
        Dim stepTotalTime As Double = Me.Executees.Max(Function(child) child.GetTotalTimeFromCurrentPosition)

        ActivityLog.LogInfo("#################################", $"step:{_stepNumber} -- {stepTotalTime}")
        Return stepTotalTime
    End Function

    ''' <summary>
    ''' This method takes a step and duplicates it (so you are sure every property is tied to this step's parent (i.e. the sequence), 
    ''' then it creates a delay trigger and starts 
    ''' It will then add the step copy to the sequence
    ''' </summary>
    ''' <param name="stepToDuplicate"></param>
    Public Sub DuplicateAndAddToMe(ByVal stepToDuplicate As SequenceStep)
        ' The copy starts with no executor. It is wrapped in a new delay trigger under this step,
        ' so it runs once this step starts.
        Dim stepCopy As SequenceStep = CType(stepToDuplicate.Duplicate(Nothing), SequenceStep)

        Dim stepDelayTrigger As New DelayTrigger(Me, stepCopy, New IndependentExecutionStrategy(stepCopy))

        Me.Executees.Add(stepDelayTrigger)

        ' The copy is numbered after being linked in, so GetNextStepNumber can reach the Sequence.
        ' The renumber then makes all numbers consecutive.
        stepCopy.StepNumber = stepCopy.GetNextStepNumber

        ' If this step has no owning Sequence, GetExecutorOfType returns Nothing and this call
        ' throws.
        Me.GetExecutorOfType(Of Sequence)(Me).RenumberSteps()

        Dim parentCue As Cue = TryCast(Me.GetHead, Cue)
        If parentCue IsNot Nothing Then parentCue.UpdateAllMotorMovementTimes()

    End Sub

    Public Sub MoveStepToMe(ByVal movingStep As SequenceStep, Optional ByVal includeTrigger As Boolean = True)
        If movingStep Is Me Then Return
        ' A step that is not started by a trigger is taken to hang directly off its Sequence, so
        ' it goes down the first-step path.
        Dim movingStepTrigger As BaseTrigger = TryCast(movingStep.Executor, BaseTrigger)

        If movingStepTrigger Is Nothing Then
            MoveTheFirstStep(movingStep)

            Return
        End If

        ' Now take all of movingStep's children triggers and move them from the movingStep to its trigger's executor
        Dim childTriggers As List(Of BaseTrigger) = movingStep.Executees.OfType(Of BaseTrigger)().ToList

        ' The steps this step triggered are handed to the step that triggered it, so the chain
        ' stays connected once this step leaves.
        For Each trig As BaseTrigger In childTriggers
            movingStep.Executees.Remove(trig)

            movingStepTrigger.Executor.Executees.Add(trig)
        Next

        ' Detaches the moving step's trigger from its old parent before the trigger is either
        ' reattached here or dropped.
        movingStepTrigger.Executor.Executees.Remove(movingStepTrigger)

        If includeTrigger Then
            ' Reattached here, the trigger now fires from this step. A state trigger is pointed at
            ' this step so it waits on its new parent.
            movingStepTrigger.Executor = Me

            Children.Add(movingStepTrigger)

            Dim stateTrig As StateTrigger = TryCast(movingStepTrigger, StateTrigger)
            If stateTrig IsNot Nothing Then stateTrig.WatchGoable = Me
        Else
            ' Without the trigger, the moving step's remaining children are pulled directly into
            ' this step. State triggers that watched the moving step now watch this step, and the
            ' moving step itself is left behind.
            For Each kid In movingStep.Executees.ToList
                kid.Executor = Nothing

                movingStep.Executees.Remove(kid)

                Me.Executees.Add(kid)

                kid.Executor = Me

                Dim stateTrig As StateTrigger = TryCast(kid, StateTrigger)
                If stateTrig IsNot Nothing Then
                    If stateTrig.WatchGoable Is movingStep Then
                        stateTrig.WatchGoable = Me
                    End If
                End If
            Next
        End If

        ' Renumbers this step's Sequence and recomputes movement times for the owning Cue, because
        ' the step order and timing have changed.
        Me.GetExecutorOfType(Of Sequence)(Me).RenumberSteps()

        Dim parentCue As Cue = TryCast(Me.GetHead, Cue)
        If parentCue IsNot Nothing Then parentCue.UpdateAllMotorMovementTimes()
    End Sub

    Public Sub MergeStepIntoMe(ByVal movingStep As SequenceStep)
        If movingStep Is Me Then Return

        ' This throws an ArgumentException before anything moves if any incoming child fails
        ' UniquenessCheck against an existing child.
        CheckStepUniqueness(movingStep)

        ' Step 1 has no trigger of its own, so it needs the dedicated path that promotes step 2.
        If movingStep.StepNumber = 1 Then
            MergeStepOneIntoMe(movingStep)

            Return
        End If

        ' Across sequences, the merge becomes a move without the trigger. MoveStepToMe renumbers
        ' this sequence, and the source sequence is renumbered here.
        If Not AreSameSequence(movingStep) Then
            Dim mySequence As Sequence = movingStep.GetExecutorOfType(Of Sequence)(movingStep)
            If mySequence Is Nothing Then Return

            MoveStepToMe(movingStep, False)

            mySequence.RenumberSteps()

            Dim parentCue As Cue = TryCast(Me.GetHead, Cue)
            If parentCue IsNot Nothing Then parentCue.UpdateAllMotorMovementTimes()

            Return
        End If

        ' Within one sequence every step after the first hangs under a trigger; if it does not,
        ' nothing is merged.
        Dim movingStepTrigger As BaseTrigger = TryCast(movingStep.Executor, BaseTrigger)
        If movingStepTrigger Is Nothing Then Return

        Dim movingStepParent As IGoable = movingStepTrigger.Executor

        movingStepTrigger.Executor = Nothing

        ' If this step is triggered directly by the earlier moving step, its trigger would
        ' otherwise be pulled into this step along with the other children. So the trigger is
        ' first lifted to the moving step's parent.
        If movingStep.StepNumber < Me.StepNumber AndAlso movingStep.Executees.Contains(Me.Executor) Then
            movingStepParent.Executees.Add(Me.Executor)
            movingStep.Executees.Remove(Me.Executor)

            Me.Executor.Executor = movingStepParent
        End If

        ' The list is copied with ToList because the loop removes items from the collection it
        ' iterates. Each child is moved into this step, and state triggers watching the moving
        ' step are retargeted to this step.
        For Each kid As IGoable In movingStep.Executees.ToList
            kid.Executor = Nothing

            movingStep.Executees.Remove(kid)

            Me.Executees.Add(kid)

            kid.Executor = Me

            Dim sTrig As StateTrigger = TryCast(kid, StateTrigger)
            If Not sTrig Is Nothing Then
                If sTrig.WatchGoable Is movingStep Then
                    sTrig.WatchGoable = Me
                End If
            End If
        Next

        ' If this step's own trigger waited on the moving step, it now waits on the moving step's
        ' parent, which takes the moving step's place.
        Dim sTrigger As StateTrigger = TryCast(Me.Executor, StateTrigger)
        If Not sTrigger Is Nothing Then
            If sTrigger.WatchGoable Is movingStep Then sTrigger.WatchGoable = movingStepParent
        End If

        ' The moving step is dropped from the tree by removing its trigger from the old parent.
        movingStepParent.Executees.Remove(movingStepTrigger)

        Dim mySeq As Sequence = Me.GetExecutorOfType(Of Sequence)(Me)
        If mySeq Is Nothing Then Return

        mySeq.RenumberSteps()

        Dim myCue As Cue = TryCast(Me.GetHead, Cue)
        If myCue Is Nothing Then Return

        myCue.UpdateAllMotorMovementTimes()
    End Sub

    Private Sub MergeStepOneIntoMe(ByVal movingStep As SequenceStep)
        ' This only handles step 1. The CType below throws if step 1's executor is not a Sequence.
        If Not movingStep.StepNumber = 1 Then Return

        Dim movingStepSequence As Sequence = CType(movingStep.Executor, Sequence)

        Dim orderedList = Me.GetOrderedListOfGoables(Of SequenceStep)(movingStepSequence)
        If orderedList.Count > 1 Then
            ' Step 2's trigger is removed from step 1, and step 2 is added directly to the
            ' Sequence as its new root. If no step is numbered 2, nothing changes at all.
            Dim stepTwo As SequenceStep = orderedList.FirstOrDefault(Function(stp) stp.StepNumber = 2)
            If stepTwo Is Nothing Then Return

            movingStep.Children.Remove(stepTwo.Executor)
            movingStepSequence.Children.Add(stepTwo)
        End If

        ' Step 1 leaves the Sequence, and everything it still holds, including any remaining
        ' triggers, moves into this step.
        movingStepSequence.Children.Remove(movingStep)

        For Each kid As IGoable In movingStep.Executees.ToList
            kid.Executor = Nothing

            movingStep.Executees.Remove(kid)

            Me.Executees.Add(kid)

            kid.Executor = Me
        Next

        movingStepSequence.RenumberSteps()

        Dim parentCue As Cue = TryCast(Me.GetHead, Cue)
        If parentCue Is Nothing Then Return

        parentCue.UpdateAllMotorMovementTimes()
    End Sub

    ''' <summary>
    ''' Compares every incoming child against every existing child, so the cost grows with the
    ''' product of both counts.
    ''' </summary>
    Private Sub CheckStepUniqueness(ByVal otherStep As Object)
        For Each otherKid In otherStep.Executees
            For Each childGoable As IGoable In Me.Executees
                If Not childGoable.UniquenessCheck(otherKid) Then Throw New ArgumentException("Item already exists")
            Next
        Next
    End Sub

    ''' <summary>
    ''' Both steps need an owning Sequence; if either is missing, they are treated as being in
    ''' different sequences.
    ''' </summary>
    Private Function AreSameSequence(ByVal otherStep As SequenceStep) As Boolean
        Dim mySequence As Sequence = Me.GetExecutorOfType(Of Sequence)(Me)
        If mySequence Is Nothing Then Return False

        Dim otherSequence As Sequence = Me.GetExecutorOfType(Of Sequence)(otherStep)
        If otherSequence Is Nothing Then Return False

        Return mySequence Is otherSequence
    End Function

    Public Overrides Function CalculateStateWithOutChild(ByVal childToIgnore As IGoable) As GoableStates.BaseGoableState
        ' Computes what the step's state would be once the given child is gone.
        Dim otherChildren As List(Of IGoable) = Me.Executees.Where(Function(child) (Not child Is childToIgnore)).ToList

        ' This should never happen from a trigger callback. THAT SAID, I put this toe in here to account for when grouping or moving a trigger.
        '      If it's grouped or moved, and it has no children, it's state will be 'Inactive' -- when really, it's state would usually start as idle
        If otherChildren.Count < 1 Then Return New Idle(Me, New GoableExecutorStrategy(Me))

        ' Note:  As soon as one of the children is faulted, it doesn't matter what the other children are doing, the goable is faulted
        If otherChildren.All(Function(child) (child.State.IsComplete Or child.State.IsInactive)) Then Return New Complete(Me, New GoableExecutorStrategy(Me))
        If otherChildren.Any(Function(child) child.State.IsFaulted) Then Return New Faulted(Me, New GoableExecutorStrategy(Me))

        ' For example, Running with Inactive gives Running, and Loaded with Inactive gives Loaded.
        ' Only all Inactive reaches the Inactive result.
        If otherChildren.All(Function(child) (child.State.IsRunning Or child.State.IsInactive)) Then Return New Running(Me, New GoableExecutorStrategy(Me))
        If otherChildren.All(Function(child) (child.State.IsLoaded Or child.State.IsInactive)) Then Return New Loaded(Me, New GoableExecutorStrategy(Me))
        If otherChildren.All(Function(child) child.State.IsInactive) Then Return New Inactive(Me, New GoableExecutorStrategy(Me))

        Dim areAllIdle As Boolean = True
        Dim areAllComplete As Boolean = True

        For Each goable In otherChildren
            If Not goable.State.IsIdle Then areAllIdle = False
            If Not goable.State.IsComplete Then areAllComplete = False
        Next

        ' Each flag is cleared on its own, so Complete comes back only when every other child is
        ' Complete. All Idle, a mix of Idle and Complete, or one Running and one Loaded gives Idle.
        If areAllComplete Then Return New Complete(Me, New GoableExecutorStrategy(Me))
        Return New Idle(Me, New GoableExecutorStrategy(Me))
    End Function
    Public Overrides Function CalculateTotalTimeWithoutChild(ByVal childToIgnore As IGoable) As Double
        Dim otherChildren As List(Of IGoable) = Me.Executees.Where(Function(child) (Not child Is childToIgnore)).ToList
        ' StateTrigger children are left out of the maximum. For example, a 4s movement and a
        ' state trigger reporting 9s give 4.
        If otherChildren.Count < 1 Then Return 0

        otherChildren = otherChildren.Where(Function(child) Not TypeOf child Is StateTrigger).ToList
        If otherChildren.Count < 1 Then Return 0

        Return otherChildren.Max(Function(child) child.TotalTime)
    End Function
    Public Overrides Function ToString() As String
        Return $"Step #{Me._stepNumber}"
    End Function

    '/////////////////////////////////
    ' The Protected Intermediate Level
    '/////////////////////////////////
    Private Sub MoveTheFirstStep(ByVal movingStep As SequenceStep)
        ' Handles a step that hangs directly off its Sequence. If the step is not under a
        ' Sequence, nothing happens.
        If movingStep Is Me Then Return

        Dim movingStepSequence As Sequence = TryCast(movingStep.Executor, Sequence)
        If movingStepSequence Is Nothing Then Return

        Dim childTriggers As List(Of BaseTrigger) = movingStep.Executees.OfType(Of BaseTrigger)().ToList

        ' Triggers under the moving step are regrouped under a fresh step created in the Sequence,
        ' so the steps they start still have a root once the moving step leaves.
        If childTriggers.Count > 0 Then
            Dim newStepOne As SequenceStep = movingStepSequence.AddNewSequenceStep
            For Each trig As BaseTrigger In childTriggers
                movingStep.Executees.Remove(trig)

                trig.Executor = Me
                newStepOne.Executees.Add(trig)
            Next
        End If

        ' The moving step is taken out of the Sequence and wrapped in a new delay trigger under
        ' this step, so it now runs after this step starts.
        movingStepSequence.Executees.Remove(movingStep)

        ' Now add the section that adds the new delay trigger
        Dim stepDelayTrigger As New DelayTrigger(Me, movingStep, New IndependentExecutionStrategy(movingStep))

        Me.Children.Add(stepDelayTrigger)

        movingStepSequence.RenumberSteps()

        Dim parentCue As Cue = TryCast(Me.GetHead, Cue)
        If parentCue IsNot Nothing Then parentCue.UpdateAllMotorMovementTimes()
    End Sub

    '/////////////////////////////////////////
    '//////////////// Overrides ///////////////
    '/////////////////////////////////////////
    Protected Overrides Function RecursivePreviousNodeSearchCriteriaMatch(ByVal other As BaseGoable) As Boolean
        ' Any candidate node matches, regardless of its type or state.
        Return True
    End Function
    Protected Overrides Sub CalculateState()
        MyBase.CalculateState()

        ' These checks are not exclusive, so one recalculation can end several states in turn.
        ' With no children, every All check is true and every Any check is false.
        If Me.Executees.All(Function(child) child.State.IsComplete Or child.State.IsInactive) Then Me.State.EndComplete()
        If Me.Executees.Any(Function(child) child.State.IsFaulted) Then Me.State.EndFault()

        If Me.Executees.Any(Function(child) child.State.IsRunning) Then State.EndGo()
        If Me.Executees.All(Function(child) child.State.IsLoaded Or child.State.IsInactive) Then Me.State.EndLoad()

        Dim areAllIdle As Boolean = True
        Dim areAllComplete As Boolean = True
        Dim areAllInActive As Boolean = True

        For Each goable In Me.Executees
            If Not goable.State.IsIdle AndAlso Not goable.State.IsComplete AndAlso Not goable.State.IsInactive Then
                areAllIdle = False
                areAllComplete = False
                areAllInActive = False
            End If
        Next

        If areAllIdle And areAllComplete And areAllInActive Then Me.State.EndComplete()

        ' Unload ends last when every child is Idle or Inactive.
        If Me.Executees.All(Function(child) child.State.IsIdle Or child.State.IsInactive) Then State.EndUnload()
    End Sub

    Protected Overrides Function ConstructParagraphDescription() As String
        Dim sb As New System.Text.StringBuilder
        sb.Append(Me.Name)
        sb.Append(":")

        ' Collects the step's motor movements.
        Dim motorMovements As List(Of MotorMovement) = Me.Executees.OfType(Of MotorMovement).ToList


    End Function
    Protected Overrides Sub ChildAdded(child As IGoable)
        MyBase.ChildAdded(child)

        ' Keeps each child's executor back-reference pointing at this step while it is in the
        ' collection.
        child.Executor = Me
    End Sub
    Protected Overrides Sub ChildRemoved(child As IGoable)
        MyBase.ChildRemoved(child)

        ' A removed child has its executor cleared so it no longer points at this step.
        child.Executor = Nothing
    End Sub
End Class
