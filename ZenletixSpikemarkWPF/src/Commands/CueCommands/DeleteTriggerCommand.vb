' Deletes a trigger by merging its Executee step into its Executor step, behind the "Goable
' Editor" permission. SecureCanExecute enables the command only for a BaseTrigger that is not
' running. TriggerStateChanged lets callers make bound controls run that check again. After the
' merge attempt, every open movement editor window is reset to an empty editor.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Triggers
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports System.Windows

Namespace Commands.CueCommands

    Public Class DeleteTriggerCommand
        Inherits SecuredCommand

        Private _Name As String = "Delete Trigger"

        Protected Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Protected Overrides Function SecureCanExecute(ByVal parameter As Object) As Boolean

            'Only allow editing of these items if something is selected
            Dim t As BaseTrigger = TryCast(parameter, BaseTrigger)
            ' Any other parameter, including Nothing, disables the command.
            If t Is Nothing Then
                Return False
            Else
                ' Only allow Delete Trigger if not running
                Return Not t.State.IsRunning
            End If
        End Function

        <AuthorizationAspect(PermissionName:="Goable Editor")> _
        Protected Overrides Sub SecureExecute(ByVal param As Object)
            Dim trigger As BaseTrigger = TryCast(param, BaseTrigger)
            If (trigger IsNot Nothing) Then
                ZENLETIX.Logging.ActivityLog.LogInfo("Delete trigger command", String.Format("deleting {0}", trigger.Name))
                Try
                    ' The Executor is cast to a SequenceStep and absorbs the Executee. An
                    ' ArgumentException from this is shown to the user with its message, while a
                    ' NullReferenceException is caught without any message.
                    DirectCast(trigger.Executor, SpikemarkCore.SequenceStep).MergeStepIntoMe(DirectCast(trigger.Executee, SequenceStep))
                Catch ex As NullReferenceException
                Catch ex As ArgumentException
                    MsgBox(String.Format("Cannot delete this trigger. {0}", ex.Message))
                End Try
                ' Runs whether or not the merge succeeded.
                ClearOpenMovementEditorWindows()
            End If
        End Sub

        Public Sub TriggerStateChanged()
            RaiseCanExecuteChanged(Nothing, Nothing)
        End Sub

        Private Sub ClearOpenMovementEditorWindows()
            For Each win As Window In Application.Current.Windows
                If TypeOf win Is MovementEditorWindow Then
                    ' A NullGoableEditorVM replaces the content, so no editor window keeps showing
                    ' a view model from before the deletion.
                    DirectCast(win, MovementEditorWindow).Content = New ViewModels.NullGoableEditorVM()
                End If
            Next
        End Sub
    End Class

End Namespace
