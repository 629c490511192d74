Option Explicit On

Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Triggers
Imports Zenletix.SpikemarkCore.Movements
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports Zenletix.SpikemarkCore.SpikemarkActions
Imports Zenletix.SpikemarkWPF.ViewModels.Movements
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports Zenletix.SpikemarkWPF.ViewModels.SpikemarkActions
Imports Zenletix.SpikemarkWPF.ViewModels.Triggers
Imports Zenletix.SpikemarkWPF.Commands.CueCommands
Imports System.Windows.Input
Imports System.Windows

Namespace ViewModels
''' <summary>
''' View model for one sequence step. It mirrors the model step's Children as child view models and
''' must stay subscribed to the model's events to remain in step with it.
''' </summary>
Public Class SequenceStepVM
    Inherits BaseGoableVM

#Region " Constructors "

    Public Sub New(sequenceStep As SequenceStep, stagehandSource As IList(Of StagehandVM), pbManager As IPlaybackManager)
        MyBase.New(sequenceStep, stagehandSource, pbManager)

        _BackingSequenceStep = sequenceStep
        _ChildVMs = New ObservableCollection(Of BaseGoableVM)

        InitChildren()

        ' pbManager must be a concrete PlaybackManager here, or this cast throws.
        _LoadFromHereCmd = New LoadFromHereCommand(CType(pbManager, PlaybackManager))
        PasteCmd = New PasteSequenceStepCommand(Me)
        PasteAllCmd = New PasteAllSequenceStepCommand(Me)
        DeleteCmd = New DeleteSequenceStepCommand()
        DeleteAllCmd = New DeleteAllSequenceStepCommand()
        ' This needs BackingSequenceStep, so it must come after the field is set, and it needs the
        ' base constructor's StagehandVMSource and PlaybackManager.
        _RestoreStepCmd = New RestoreStepCommand(BackingSequenceStep, StagehandVMSource, PlaybackManager)

        ' Handlers are attached after InitChildren, so children already in the model are wrapped
        ' once and only later changes arrive through these events.
        AddHandler sequenceStep.PropertyChanged, AddressOf HandleSequenceStepPropertyChanged
        AddHandler sequenceStep.Children.CollectionChanged, AddressOf HandleSequenceStepChildrenChanged
    End Sub


#End Region

#Region " Model "


    Private _BackingSequenceStep As SequenceStep
    Public ReadOnly Property BackingSequenceStep As SequenceStep
        Get
            Return _BackingSequenceStep
        End Get
    End Property

#End Region

#Region " Commands "

    Private _PasteCmd As ICommand
    Public Overrides Property PasteCmd As ICommand
        Get
            Return _PasteCmd
        End Get
        Set(value As ICommand)
            _PasteCmd = value
        End Set
    End Property

    Private _PasteAllCmd As ICommand
    Public Property PasteAllCmd As ICommand
        Get
            Return _PasteAllCmd
        End Get
        Set(value As ICommand)
            _PasteAllCmd = value
        End Set
    End Property

    Private _DeleteCmd As ICommand
    Public Overrides Property DeleteCmd As ICommand
        Get
            Return _DeleteCmd
        End Get
        Set(value As ICommand)
            _DeleteCmd = value
        End Set
    End Property

    Private _DeleteAllCmd As ICommand
    Public Property DeleteAllCmd As ICommand
        Get
            Return _DeleteAllCmd
        End Get
        Set(value As ICommand)
            _DeleteAllCmd = value
        End Set
    End Property

    Private _LoadFromHereCmd As ICommand
    Public ReadOnly Property LoadFromHereCmd As ICommand
        Get
            Return _LoadFromHereCmd
        End Get
    End Property

    Private _RestoreStepCmd As ICommand
    Public ReadOnly Property RestoreStepCmd As ICommand
        Get
            Return _RestoreStepCmd
        End Get
    End Property

#End Region

#Region " Properties "

    Private _ChildVMs As ObservableCollection(Of BaseGoableVM)
    Public ReadOnly Property ChildVMs As ObservableCollection(Of BaseGoableVM)
        Get
            Return _ChildVMs
        End Get
    End Property

    ''' <summary>
    ''' Utility property to get the step number from the model
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property StepNumber As Integer
        Get
            Return BackingSequenceStep.StepNumber
        End Get
        Set(ByVal value As Integer)
            ' The model is written only on a real change; the StepNumber notification comes back
            ' through HandleSequenceStepPropertyChanged.
            If (Not value.Equals(BackingSequenceStep.StepNumber)) Then
                BackingSequenceStep.StepNumber = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only step 1 gets a 30-unit gutter; every other step gets none.
    ''' </summary>
    Public ReadOnly Property GutterWidth As Integer
        Get
            If Me.StepNumber = 1 Then
                Return 30
            Else
                Return 0
            End If
        End Get
    End Property

#End Region

#Region " Methods "


    Public Overrides Function GetEditorVM() As BaseGoableEditorVM
        Return New SequenceStepEditorVM(Me)
    End Function

    Public Overrides Sub OnDragEnter(e As DragEventArgs)
        MyBase.OnDragEnter(e)
    End Sub

    Public Overrides Sub OnDragLeave(e As DragEventArgs)
        MyBase.OnDragLeave(e)
    End Sub

    Public Overrides Sub OnDrop(e As DragEventArgs)
        MyBase.OnDrop(e)
        ' item is Object, so the call below is late-bound and fails at run time if the dropped
        ' data has no AddToSequenceStep method.
        Dim item As Object = e.Data.GetData(ADDABLE_TO_SEQUENCE_STEP_TYPE)
        If Not item Is Nothing Then
            item.AddToSequenceStep(Me)
            e.Handled = True
        End If
    End Sub

    Public Overrides Function AddToSequenceStep(sequenceStepVM As SequenceStepVM) As IAddableToSequenceStep
        ' Dropping a step onto another merges this step's model into the target step.
        sequenceStepVM.BackingSequenceStep.MergeStepIntoMe(Me.BackingSequenceStep)

        Return Me
    End Function

    ''' <summary>
    ''' Returns true if deletion of this VM from the model was successful.  Does not
    ''' catch exceptions; enclose calls to this method in a try/catch block to trap errors.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function DeleteFromCue(cueVM As CueVM) As Boolean
        ' A new command is built for each call; the result is False without deleting when
        ' CanExecute refuses the step.
        Dim delCmd As New DeleteSequenceStepCommand()
        If (delCmd.CanExecute(Me.BackingSequenceStep)) Then
            delCmd.Execute(Me.BackingSequenceStep)
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Sub CopyAndAddToSequenceStep(stepToPasteInto As SequenceStepVM)
        ' The target step receives a duplicate of this step's model; this step is left as it is.
        stepToPasteInto.BackingSequenceStep.DuplicateAndAddToMe(Me.BackingSequenceStep)
    End Sub


    ''' <summary>
    ''' Create VMs for each IGoable model child passed in, add them to this VM, and set
    ''' the TotalTime, from which certain properties of the UI progress bar are calculated.
    ''' </summary>
    ''' <param name="goableToAdd"></param>
    ''' <remarks></remarks>
    Private Sub AddChildGoable(goableToAdd As IGoable)
        'For every child that we add, we need to change the FirstXX and LastXX flags for
        'all children.
        Dim vmToAdd As MovementVM

        ' Types are matched exactly, so a subclass not listed here gets no VM and is silently
        ' skipped, and the order of the cases does not matter.
        Select Case goableToAdd.GetType()
            Case GetType(LockedGroupMovement)
                vmToAdd = New LockedGroupMovementVM(DirectCast(goableToAdd, LockedGroupMovement), StagehandVMSource, PlaybackManager)
            Case GetType(MotorMovement)
                vmToAdd = New MotorMovementVM(DirectCast(goableToAdd, MotorMovement), StagehandVMSource, PlaybackManager)
            Case GetType(FxMovement)
                vmToAdd = New FxMovementVM(DirectCast(goableToAdd, FxMovement), StagehandVMSource, PlaybackManager)
            Case GetType(GroupMovement)
                vmToAdd = New SynchronousGroupMovementVM(DirectCast(goableToAdd, GroupMovement), StagehandVMSource, PlaybackManager)
            Case GetType(ModbusWriteCoilMovement)
                vmToAdd = New ModbusWriteCoilMovementVM(DirectCast(goableToAdd, ModbusWriteCoilMovement), StagehandVMSource, PlaybackManager)
            Case GetType(OSCMessengerMovement)
                vmToAdd = New OscMessengerMovementVM(DirectCast(goableToAdd, OSCMessengerMovement), StagehandVMSource, PlaybackManager)
            Case GetType(MessengerMovement)
                vmToAdd = New UdpMessengerMovementVM(DirectCast(goableToAdd, MessengerMovement), StagehandVMSource, PlaybackManager)
            Case GetType(DelayTrigger)
                ' Triggers and actions are added directly and never receive SequenceStepTotalTime
                ' here.
                ChildVMs.Add(New DelayTriggerVM(DirectCast(goableToAdd, DelayTrigger), StagehandVMSource, PlaybackManager))
            Case GetType(StateTrigger)
                ChildVMs.Add(New StateTriggerVM(DirectCast(goableToAdd, StateTrigger), StagehandVMSource, PlaybackManager))
            Case GetType(PositionTrigger)
                ChildVMs.Add(New PositionTriggerVM(DirectCast(goableToAdd, PositionTrigger), StagehandVMSource, PlaybackManager))
            Case GetType(FxInputTrigger)
                ChildVMs.Add(New FxInputTriggerVM(DirectCast(goableToAdd, FxInputTrigger), StagehandVMSource, PlaybackManager))
            Case GetType(MotorUpdateAction)
                ChildVMs.Add(New MotorUpdateActionVM(DirectCast(goableToAdd, MotorUpdateAction), StagehandVMSource, PlaybackManager))
            Case GetType(MotorMethodAction)
                ChildVMs.Add(New MotorMethodActionVM(DirectCast(goableToAdd, MotorMethodAction), StagehandVMSource, PlaybackManager))
            Case GetType(PlaybackUpdateAction)
                ChildVMs.Add(New PlaybackUpdateActionVM(DirectCast(goableToAdd, PlaybackUpdateAction), StagehandVMSource, PlaybackManager))
        End Select

        ' vmToAdd is only set for movements; for triggers, actions and unknown types it stays
        ' Nothing.
        If Not vmToAdd Is Nothing Then
            ChildVMs.Add(vmToAdd)
            ' The total time is copied after the add; later changes are pushed from
            ' HandleSequenceStepPropertyChanged.
            vmToAdd.SequenceStepTotalTime = Me.TotalTime
        End If

    End Sub

    ''' <summary>
    ''' This manages changes to the SequenceStep.  When one is made, the TotalTime of
    ''' all children must be updated so the UI can correctly calculate the progress
    ''' time bar in each movement VM.  Also, changes to step number and time remaining
    ''' are handled here, for performance reasons.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub HandleSequenceStepPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = NameOf(SequenceStep.StepNumber) Then
            NotifyPropertyChanged(NameOf(StepNumber))
        End If
        If e.PropertyName = NameOf(SequenceStep.TimeRemaining) Then
            NotifyPropertyChanged(NameOf(SequenceStep.TimeRemaining))
        End If
        If e.PropertyName = NameOf(SequenceStep.TotalTime) Then
            'Call NotifyPropertyChanged() for the TotalTime of the SequenceStep,
            'then set the TotalTime of all children.
            NotifyPropertyChanged(NameOf(SequenceStep.TotalTime))
            ' Only VMs flagged IsSequenceStepChildVM get the new total, and the cast assumes every
            ' such VM is a BaseSequenceStepChildVM.
            For Each movementVM In From x In ChildVMs Where x.IsSequenceStepChildVM
                DirectCast(movementVM, BaseSequenceStepChildVM).SequenceStepTotalTime = Me.TotalTime
            Next
        End If
        If e.PropertyName = NameOf(SequenceStep.State) Then
            ' State changes make the delete commands re-check CanExecute. These casts assume the
            ' public setters still hold the types the constructor assigned; any other command type
            ' makes them throw.
            DirectCast(DeleteCmd, DeleteSequenceStepCommand).MovementStateChanged()
            DirectCast(DeleteAllCmd, DeleteAllSequenceStepCommand).MovementStateChanged()
        End If
    End Sub

    Private Sub HandleSequenceStepChildrenChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)


        ' New child VMs are always appended at the end, whatever e.NewStartingIndex says.
        If e.Action = System.Collections.Specialized.NotifyCollectionChangedAction.Add Then  ' 0 = Add
            For Each goable As IGoable In e.NewItems
                AddChildGoable(goable)
            Next

        End If

        If e.Action = System.Collections.Specialized.NotifyCollectionChangedAction.Remove Then ' 1 = Remove
            For Each goable As IGoable In e.OldItems
                ' Matching is by model reference, not by index.
                Dim vmToDelete As BaseGoableVM = (From x In ChildVMs Where x.BackingGoable Is goable).FirstOrDefault()
                'The ObservableCollection.Remove() method doesn't take indecies (i.e., no notion
                'of order); it searches through the collection looking for the matching item and removes it if found.  This is OK, but
                'if you remove the same object twice, it is never found (when you remove it the second time, it's not there).  Thus,
                'being careful in this case (testing for Nothing) is probably a good idea.
                If Not vmToDelete Is Nothing Then
                    ChildVMs.Remove(vmToDelete)
                End If

            Next
            ' Removing the last child can remove this whole step from its Sequence.
            DeleteEmptySequenceStep()

        End If

        If e.Action = System.Collections.Specialized.NotifyCollectionChangedAction.Move Then
            ' Move assumes ChildVMs has the same order as the model's Children and moves one item
            ' only.
            Dim vm As BaseGoableVM = ChildVMs(e.OldStartingIndex)
            ChildVMs.RemoveAt(e.OldStartingIndex)
            ChildVMs.Insert(e.NewStartingIndex, vm)
        End If

        If e.Action = Specialized.NotifyCollectionChangedAction.Reset Then
            ' Reset empties the VM list without rebuilding it from the model.
            ChildVMs.Clear()
        End If

        ' In all cases, we need to reset the flags that signal first/last movement
        ResetFirstAndLastMovementFlagsInMovementAndTriggerVMs()

    End Sub

    ''' <summary>
    ''' Called if a SequenceStepChild is deleted.  If Me (the SequenceStepVM)
    ''' has no children, then it is the last one in the Sequence, and must
    ''' be deleted.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DeleteEmptySequenceStep()
        ' delete this SequenceStep if it has no more children
        If Me.BackingSequenceStep.Children.Count = 0 Then
            ' The step only removes itself when its Executor is a Sequence; otherwise an empty
            ' step stays.
            Dim sequence As Sequence = TryCast(CType(BackingSequenceStep, BaseGoable).Executor, Sequence)
            If (Not sequence Is Nothing) Then
                sequence.Children.Remove(BackingSequenceStep)
            End If
        End If

    End Sub

    Private Sub InitChildren()
        For Each goable As IGoable In BackingSequenceStep.Children
            AddChildGoable(goable)
        Next

        ResetFirstAndLastMovementFlagsInMovementAndTriggerVMs()

    End Sub

    ''' <summary>
    ''' Loop through all ChildVMs and set the IsFirst/LastNonTriggerSequenceStepChildVM flag,
    ''' which is used to display the progress bar for a SequenceStepChild.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ResetFirstAndLastMovementFlagsInMovementAndTriggerVMs()
        ' Every flag is cleared first, so no stale first/last mark survives a reorder or removal.
        For Each bag As BaseGoableVM In Me.ChildVMs
            bag.IsFirstNonTriggerSequenceStepChild = False
            bag.IsLastNonTriggerSequenceStepChild = False
        Next

        ' Despite the variable names, both picks use the IsSequenceStepChildVM filter. With three
        ' such VMs A, B and C, A is first, C is last and B is neither.
        Dim movementVM As BaseGoableVM = (From x In Me.ChildVMs Where x.IsSequenceStepChildVM).FirstOrDefault
        Dim movementTriggerVM As BaseGoableVM = (From x In Me.ChildVMs Where x.IsSequenceStepChildVM).LastOrDefault

        If Not movementVM Is Nothing Then
            movementVM.IsFirstNonTriggerSequenceStepChild = True
        End If


        If Not movementTriggerVM Is Nothing Then
            ' With only one qualifying VM, it is marked first but never last.
            If movementVM Is movementTriggerVM Then
                movementVM.IsLastNonTriggerSequenceStepChild = False
            Else
                movementTriggerVM.IsLastNonTriggerSequenceStepChild = True
            End If
        End If

    End Sub

    Public Overrides Function ToString() As String
        Return $"Sequence Step #{StepNumber} viewmodel"

    End Function


#End Region

End Class
End Namespace
