' Abstract base for view models that wrap a BaseSpikemarkAction(Of T) as a child of a sequence
' step. It holds one backing action, moves the PropertyChanged subscription whenever that action
' is replaced, and routes the events to HandleActionPropertyChanged, which each subclass
' implements. The overridable label properties supply placeholder text that subclasses such as
' MotorMethodActionVM replace. The displayed value comes from the action's SetPropertyValue. The
' same backing action is what AddToSequenceStep moves into a step and what DeleteFromCue passes to
' a fresh DeleteActionCommand.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.SpikemarkActions
Imports Zenletix.SpikemarkWPF.Commands.CueCommands
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports System.Windows.Input
Imports System.ComponentModel

Namespace ViewModels.SpikemarkActions


    Public MustInherit Class BaseSpikemarkActionVM(Of T)
        Inherits BaseSequenceStepChildVM

        Public Sub New(ByVal spikemarkAction As BaseSpikemarkAction(Of T),
                       stagehandSource As IList(Of StagehandVM),
                       pbManager As IPlaybackManager)
            MyBase.New(spikemarkAction, stagehandSource, pbManager, False)

            ' Assigning through the property rather than the field attaches the PropertyChanged
            ' handler to the action.
            Me.BackingSpikemarkAction = spikemarkAction
            ' SetPropertyName reads the action set just above. The field's initializer ran while
            ' the action was still Nothing and gave " -- ", which this overwrites.
            Me._TargetPropertyLabel = Me.SetPropertyName
        End Sub

        Private _IsActionVM As Boolean = True
        Public Overrides ReadOnly Property IsActionVM() As Boolean
            Get
                Return Me._IsActionVM
            End Get
        End Property


        Protected _backingSpikemarkAction As BaseSpikemarkAction(Of T)
        Public Property BackingSpikemarkAction() As BaseSpikemarkAction(Of T)
            Get
                Return Me._backingSpikemarkAction
            End Get
            Set(ByVal value As BaseSpikemarkAction(Of T))
                ' Reference comparison: assigning the same action again neither re-subscribes nor
                ' raises a change.
                If value IsNot Me._backingSpikemarkAction Then
                    ' The handler is removed before the field changes, while the old action is
                    ' still reachable. A new delegate for the same method and target compares
                    ' equal, so the removal matches.
                    If Me._backingSpikemarkAction IsNot Nothing Then RemoveHandler Me._backingSpikemarkAction.PropertyChanged, New PropertyChangedEventHandler(AddressOf HandleActionPropertyChanged)
                    Me._backingSpikemarkAction = value
                    ' Nothing is accepted. SetPropertyName and SetPropertyValue then fall back to
                    ' " -- " and Nothing.
                    If Me._backingSpikemarkAction IsNot Nothing Then AddHandler Me._backingSpikemarkAction.PropertyChanged, New PropertyChangedEventHandler(AddressOf HandleActionPropertyChanged)
                    Me.NotifyPropertyChanged("BackingSpikemarkAction")
                End If
            End Set
        End Property

        Public ReadOnly Property SetPropertyName() As String
            Get
                If Me.BackingSpikemarkAction Is Nothing Then
                    ' Placeholder when no action is attached; the default labels below use the
                    ' same text.
                    Return " -- "
                Else
                    Return Me.BackingSpikemarkAction.SetActionableName
                End If
            End Get
        End Property

        Public ReadOnly Property SetPropertyValue() As Object
            Get
                If Me.BackingSpikemarkAction Is Nothing Then
                    Return Nothing
                Else
                    Return Me.BackingSpikemarkAction.SetPropertyValue
                End If
            End Get
        End Property

        Private _Description As String = "Description here"
        Public Overridable ReadOnly Property Description() As String
            Get
                Return Me._Description
            End Get
        End Property

        Private ReadOnly _ActionDescription As String = "Set "
        Public Overridable ReadOnly Property ActionDescription() As String
            Get
                Return Me._ActionDescription
            End Get
        End Property

        Private ReadOnly _TargetObjectTypeLabel As String = " -- "
        Public Overridable ReadOnly Property TargetObjectTypeLabel() As String
            Get
                Return Me._TargetObjectTypeLabel
            End Get
        End Property

        Private ReadOnly _TargetObjectLabel As String = " -- "
        Public Overridable ReadOnly Property TargetObjectLabel() As String
            Get
                Return Me._TargetObjectLabel
            End Get
        End Property

        ''' <summary>
        ''' This readonly field is set once, in the constructor after it assigns
        ''' BackingSpikemarkAction. Later name changes on the action do not reach it.
        ''' </summary>
        Private ReadOnly _TargetPropertyLabel As String = Me.SetPropertyName
        Public Overridable ReadOnly Property TargetPropertyLabel() As String
            Get
                Return Me._TargetPropertyLabel
            End Get
        End Property

        Private ReadOnly _TargetValueLabel As String = " -- "
        Public Overridable ReadOnly Property TargetValueLabel() As String
            Get
                Return Me._TargetValueLabel
            End Get
        End Property

        Private ReadOnly _ActionChangeDescription As String = " To "
        Public Overridable ReadOnly Property ActionChangeDescription() As String
            Get
                Return Me._ActionChangeDescription
            End Get
        End Property



        ''' <summary>
        ''' Turns the action's value into display text. For example, 42 becomes "42" and a missing
        ''' value becomes the literal "Nothing".
        ''' </summary>
        Public Overridable ReadOnly Property ActionChangeValue() As String
            Get
                If Me.SetPropertyValue Is Nothing Then
                    Return "Nothing"
                Else
                    Return Me.SetPropertyValue.ToString()
                End If
            End Get
        End Property

        ''' <summary>
        ''' Created once per view model and shared by every binding to EditActionCmd.
        ''' </summary>
        Private ReadOnly _EditActionCmd As ICommand = New EditMovementOrTriggerCommand(False)
        Public Overridable ReadOnly Property EditActionCmd() As System.Windows.Input.ICommand
            Get
                Return Me._EditActionCmd
            End Get
        End Property

        Public Overrides Property DeleteCmd As ICommand = New DeleteActionCommand

        Public Overrides Function AddToSequenceStep(ByVal sequenceStepVM As SequenceStepVM) As IAddableToSequenceStep
            ' Without an action there is nothing to move, and Nothing tells the caller the add did
            ' not happen.
            If Me.BackingSpikemarkAction Is Nothing Then
                Return Nothing
            Else
                ' The move happens on the model: the action goes to the step's
                ' BackingSequenceStep, and this same view model is returned to represent it.
                sequenceStepVM.BackingSequenceStep.MoveGoableToMe(Me.BackingSpikemarkAction)

                Return Me
            End If
        End Function

        Public Overrides Function DeleteFromCue(cueVM As CueVM) As Boolean
            ' A fresh command is used instead of DeleteCmd. The result reports whether CanExecute
            ' allowed the delete for this action.
            Dim cmd As DeleteActionCommand = New DeleteActionCommand
            If cmd.CanExecute(Me.BackingSpikemarkAction) Then
                cmd.Execute(Me.BackingSpikemarkAction)
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' MotorMethodActionVM implements this by returning the existing backing action, or a new
        ''' unattached one when there is none.
        ''' </summary>
        Public MustOverride Function GetOrCreateNewSpikemarkAction() As BaseSpikemarkAction(Of T)

        ''' <summary>
        ''' Called for every PropertyChanged of the current backing action. Implementations
        ''' translate model property names into notifications on this view model's labels.
        ''' </summary>
        Protected MustOverride Sub HandleActionPropertyChanged(ByVal sender As Object, e As PropertyChangedEventArgs)

    End Class


End Namespace
