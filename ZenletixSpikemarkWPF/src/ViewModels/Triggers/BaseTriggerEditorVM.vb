' Edits a trigger's view model: it holds the BaseTriggerVM it was built for and passes that
' trigger's executor and executee labels through. It replaces the inherited delete command with a
' trigger-specific one, so delete work is done by that command rather than Delete. It builds the
' editor control with itself as both the DataContext and the content of the parameters area.
' Subclasses supply the type label and the actual fields to edit.
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore

Namespace ViewModels.Triggers
    Public MustInherit Class BaseTriggerEditorVM : Inherits BaseGoableEditorVM
        Public MustOverride ReadOnly Property TriggerTypeLabel As String

        Public Sub New(triggerVM As BaseGoableVM)
            MyBase.New(triggerVM)
            Me.DeleteCmd = New Commands.CueCommands.DeleteTriggerCommand
            ' The cast throws InvalidCastException if the given view model is not a BaseTriggerVM,
            ' so only trigger view models may reach this constructor.
            _BackingTriggerVM = DirectCast(triggerVM, BaseTriggerVM)
        End Sub

        Public ReadOnly Property BackingTriggerVM As BaseTriggerVM

        Public Overrides Property DeleteCmd As ICommand

        Public Overridable ReadOnly Property ExecutorLabel As String
            Get
                Return Me.BackingTriggerVM.ExecutorLabel
            End Get
        End Property

        Public Overridable ReadOnly Property ExecuteeLabel As String
            Get
                Return Me.BackingTriggerVM.ExecuteeLabel
            End Get
        End Property

        Public Overrides ReadOnly Property WindowTitle As String = "Trigger Editor"

        Public Overrides Sub Delete()
            'delete will not be called, as DeleteCmd is overridden to its own type
            'logic goes in DeleteTriggerCommand instead
        End Sub

        Protected Overrides Sub HandleGoableStateChanged()
            ' The cast relies on DeleteCmd still holding the DeleteTriggerCommand set in the
            ' constructor; assigning any other command type makes every state change throw here.
            DirectCast(Me.DeleteCmd, Commands.CueCommands.DeleteTriggerCommand).TriggerStateChanged()
        End Sub

        Public Overrides Function GetEditorControl() As System.Windows.Controls.ContentControl
            Dim editorControl = New Controls.CueList.TriggerEditorControl With {.DataContext = Me}
            ' The same view model object serves as the whole control's DataContext and as the
            ' content of its parameters region.
            editorControl.EditableParametersControl.Content = Me
            Return editorControl
        End Function
    End Class
End Namespace
