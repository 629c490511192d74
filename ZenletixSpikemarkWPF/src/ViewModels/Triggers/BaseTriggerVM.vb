' Wraps a core trigger for the cue list: it builds a readable sentence from overridable executor,
' action and executee parts, and shows the editing state through a border brush. The constructor
' subscribes to the backing trigger's PropertyChanged and routes it to the subclass handler
' HandleTriggerPropertyChanged. It also wraps the executee step in a SequenceStepVM so that
' drag-and-drop can be passed on to it. An Alt-drop of a trigger tool swaps the core trigger for a
' new type, keeping the executor and executee. Deleting uses DeleteTriggerCommand, and adding to a
' step moves the executee step in the core model.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Triggers
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace ViewModels.Triggers
    Public MustInherit Class BaseTriggerVM : Inherits BaseGoableVM
        Public Sub New(ByVal trigger As BaseTrigger, ByVal stagehandSource As IList(Of StagehandVM), ByVal pbManager As IPlaybackManager)
            MyBase.New(trigger, stagehandSource, pbManager)
            Me.DeleteCmd = New Commands.CueCommands.DeleteTriggerCommand

            _BackingTrigger = trigger

            If Me.BackingTrigger IsNot Nothing Then
                ' The subscription exists only when a trigger was given, so without one
                ' HandleTriggerPropertyChanged is never called.
                AddHandler trigger.PropertyChanged, AddressOf HandleTriggerPropertyChanged

                If Me.BackingTrigger.Executee IsNot Nothing Then
                    ' If the executee is not a SequenceStep, TryCast passes Nothing into the step
                    ' view model.
                    _executeeSequenceStepVM = New SequenceStepVM(TryCast(Me.BackingTrigger.Executee, SequenceStep), stagehandSource, MyBase.PlaybackManager)
                End If
            End If

            ' The read-only flag is read once, here, so the edit command sees its value at
            ' construction time.
            _EditCmd = New Commands.CueCommands.EditMovementOrTriggerCommand(MyBase._isReadOnly)
        End Sub

        ''' <summary>
        ''' Stays Nothing when there is no trigger or no executee, and then OnDrop has nowhere to
        ''' forward drops.
        ''' </summary>
        Protected _executeeSequenceStepVM As SequenceStepVM

        Public ReadOnly Property BackingTrigger As BaseTrigger

        Private _borderBrush As Brush
        Public Property BorderBrush As Brush
            Get
                ' With no brush assigned, the border falls back to the unselected background
                ' brush.
                If Me._borderBrush Is Nothing Then
                    Return BaseGoableVM.DefaultSequenceStepBackgroundBrush
                Else
                    Return Me._borderBrush
                End If
            End Get
            Set(value As Brush)
                ' This is a reference comparison, so assigning the brush already held raises no
                ' notification.
                If value IsNot Me._borderBrush Then
                    Me._borderBrush = value
                    Me.NotifyPropertyChanged(NameOf(BorderBrush))
                End If
            End Set
        End Property

        Private _isEditing As Boolean
        Public Overrides Property IsEditing As Boolean
            Get
                Return Me._isEditing
            End Get
            Set(value As Boolean)
                If value <> Me._isEditing Then
                    Me._isEditing = value
                    ' This setter raises the BorderBrush notification first, then IsEditing below;
                    ' leaving edit mode restores the default brush.
                    Me.BorderBrush = If(value, BaseGoableVM.DefaultSelectedBrush, BaseGoableVM.DefaultSequenceStepBackgroundBrush)

                    Me.NotifyPropertyChanged(NameOf(Me.IsEditing))
                End If
            End Set
        End Property

        Private _IsTriggerVM As Boolean = True
        Public Overrides ReadOnly Property IsTriggerVM As Boolean
            Get
                Return Me._IsTriggerVM
            End Get
        End Property

        Public Overridable ReadOnly Property Description As String
            Get
                ' Example: executor "Step #3", action " and then triggers ", executee "Step #5"
                ' and empty secondary parts give "Step #3 and then triggers Step #5". Subclasses
                ' change the sentence by overriding single parts.
                Return String.Format("{0}{1}{2}{3}{4}", Me.ExecutorDescription, Me.PrimaryActionDescription, Me.ExecuteeDescription, Me.SecondaryPrepositionDescription, Me.SecondaryActionDescription)
            End Get
        End Property

        Public Overridable ReadOnly Property ExecutorDescription As String
            Get
                Return Me.ExecutorLabel
            End Get
        End Property

        Public Overridable ReadOnly Property ExecuteeDescription As String
            Get
                Return Me.ExecuteeLabel
            End Get
        End Property

        Public Overridable ReadOnly Property PrimaryActionDescription As String
            Get
                Return " and then triggers "
            End Get
        End Property

        Public Overridable ReadOnly Property SecondaryPrepositionDescription As String
            Get
                Return ""
            End Get
        End Property

        Public Overridable ReadOnly Property SecondaryActionDescription As String
            Get
                Return ""
            End Get
        End Property

        Public Overridable ReadOnly Property EditCmd As ICommand
            Get
                Return Me._EditCmd
            End Get
        End Property

        Public Overrides Property DeleteCmd As ICommand

        Public Overridable ReadOnly Property ExecutorLabel As String
            Get
                ' The executor comes from the base goable, not from BackingTrigger; an executor
                ' that is not a SequenceStep gives an empty label.
                Dim [step] = TryCast(Me.BackingGoable.Executor, SequenceStep)
                If [step] Is Nothing Then
                    Return ""
                Else
                    Return String.Format("Step #{0}", [step].StepNumber)
                End If
            End Get
        End Property

        Public Overridable ReadOnly Property ExecuteeLabel As String
            Get
                Dim [step] = TryCast(Me.BackingTrigger.Executee, SequenceStep)
                If [step] Is Nothing Then
                    Return ""
                Else
                    ' StepNumber 5 becomes "Step #5"; a non-step executee gives "".
                    Return String.Format("Step #{0}", [step].StepNumber)
                End If
            End Get
        End Property

        Public ReadOnly Property ExecuteeSequenceStepVM As SequenceStepVM
            Get
                Return _executeeSequenceStepVM
            End Get
        End Property

        Public Overrides Sub OnDrop(e As DragEventArgs)
            ' The base handling runs first. If no Alt-replacement happens, the drop is passed to
            ' the executee step, so dropping on a trigger acts like dropping on the step it fires.
            MyBase.OnDrop(e)

            If Me.ReplaceTrigger(e) = False AndAlso Me.ExecuteeSequenceStepVM IsNot Nothing Then
                Me.ExecuteeSequenceStepVM.OnDrop(e)
            End If
        End Sub

        Public Overrides Function AddToSequenceStep(ByVal sequenceStepVM As SequenceStepVM) As IAddableToSequenceStep
            If Me.BackingTrigger Is Nothing Then
                ' Nothing tells the caller that nothing was added.
                Return Nothing
            Else
                ' This moves the executee step into the target step in the core model and returns
                ' this trigger view model as the added item.
                sequenceStepVM.BackingSequenceStep.MoveStepToMe(Me.BackingTrigger.Executee, True)
                Return Me
            End If
        End Function

        Public Overrides Function DeleteFromCue(cueVM As CueVM) As Boolean
            ' This uses a fresh command instance rather than DeleteCmd; the result reports whether
            ' CanExecute allowed the delete.
            Dim deleteCmd As New Commands.CueCommands.DeleteTriggerCommand
            If deleteCmd.CanExecute(Me.BackingTrigger) Then
                deleteCmd.Execute(Me.BackingTrigger)
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Alt-dropping over a trigger replaces the backing trigger with one of a different type.
        ''' </summary>
        Private Function ReplaceTrigger(e As DragEventArgs) As Boolean
            ' Alt must be among the held modifiers; others may be held with it, so Alt+Shift
            ' passes but Shift alone returns False.
            If (Keyboard.Modifiers And ModifierKeys.Alt) <> ModifierKeys.Alt Then
                Return False
            End If

            ' A missing payload or an unrecognised tool returns False, which lets OnDrop pass the
            ' drop on to the executee step.
            Dim data = e.Data.GetData(ADDABLE_TO_SEQUENCE_STEP_TYPE)
            If data Is Nothing Then
                Return False
            ElseIf TypeOf data Is Triggers.TriggerTools.DelayTriggerToolVM Then
                'replace with a DelayTrigger
                Me.BackingTrigger.ReplaceWithNewTrigger(New DelayTrigger(Me.BackingTrigger.Executor, Me.BackingTrigger.Executee, New IndependentExecutionStrategy(Me.BackingTrigger.Executee)))
                e.Handled = True
                Return True
            ElseIf TypeOf data Is Triggers.TriggerTools.CompletionTriggerToolVM Then
                'replace with a CompletionTrigger
                Me.BackingTrigger.ReplaceWithNewTrigger(New StateTrigger(Me.BackingTrigger.Executor, Me.BackingTrigger.Executor, Me.BackingTrigger.Executee, New IndependentExecutionStrategy(Me.BackingTrigger.Executee)))
                e.Handled = True
                Return True
            ElseIf TypeOf data Is Triggers.TriggerTools.PositionTriggerToolVM Then
                'replace with a PositionTrigger
                Me.BackingTrigger.ReplaceWithNewTrigger(New PositionTrigger(Nothing, Me.BackingTrigger.Executor, Me.BackingTrigger.Executee, New IndependentExecutionStrategy(Me.BackingTrigger.Executee)))
                e.Handled = True
                Return True
            ElseIf TypeOf data Is Triggers.TriggerTools.FxTriggerToolVM Then
                'replace with a FxTrigger
                Me.BackingTrigger.ReplaceWithNewTrigger(New FxInputTrigger(Nothing, Me.BackingTrigger.Executor, Me.BackingTrigger.Executee, New IndependentExecutionStrategy(Me.BackingTrigger.Executee)))
                e.Handled = True
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Subclasses map the core trigger's property names to their own notifications, such as
        ''' refreshing description parts.
        ''' </summary>
        Protected MustOverride Sub HandleTriggerPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)

        ''' <summary>
        ''' Set once in the constructor and exposed through the overridable EditCmd.
        ''' </summary>
        Private _EditCmd As ICommand
    End Class
End Namespace
