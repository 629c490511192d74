' Deletes a motor or playback action from the sequence step that executes it, behind an
' authorization check. It then blanks every open movement editor window so that none keeps showing
' the removed action.
Imports Zenletix.SpikemarkCore
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkCore.SpikemarkActions
Imports Zenletix.SpikemarkWPF.ViewModels

Namespace Commands.CueCommands
Public Class DeleteActionCommand
    Inherits SecuredCommand
    Private _Name As String = "Delete Spikemark Action"
    Protected Overloads Overrides ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property
    ''' <summary>
    ''' Enabled only for a MotorUpdateAction, PlaybackUpdateAction or MotorMethodAction whose state
    ''' is not running. AndAlso binds tighter than OrElse, so each type test pairs with its own
    ''' running check.
    ''' </summary>
    Protected Overrides Function SecureCanExecute(ByVal parameter As Object) As Boolean
        Return TypeOf (parameter) Is MotorUpdateAction AndAlso Not CType(parameter, MotorUpdateAction).State.IsRunning OrElse _
            TypeOf (parameter) Is PlaybackUpdateAction AndAlso Not CType(parameter, PlaybackUpdateAction).State.IsRunning OrElse _
            TypeOf (parameter) Is MotorMethodAction AndAlso Not CType(parameter, MotorMethodAction).State.IsRunning
    End Function

    <AuthorizationAspect(PermissionName:="Goable Editor")> _
    Protected Overrides Sub SecureExecute(ByVal param As Object)
        ' A parameter that is not a BaseGoable is ignored without logging or clearing any editors.
        Dim goableParam As BaseGoable = TryCast(param, BaseGoable)
        If goableParam IsNot Nothing Then
            ActivityLog.LogInfo("Delete Action Command", "Executing")
            Try
                CType(goableParam.Executor, SequenceStep).Children.Remove(goableParam)
            Catch ex As NullReferenceException

            End Try
            ClearOpenMovementEditorWindows()
        End If
    End Sub
    ''' <summary>
    ''' Raising CanExecuteChanged lets bound controls re-query SecureCanExecute, which depends on
    ''' State.IsRunning.
    ''' </summary>
    Public Sub MovementStateChanged()
        RaiseCanExecuteChanged(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Replaces the content of each open MovementEditorWindow with a null editor view model, so a
    ''' window that showed the deleted action stops editing it.
    ''' </summary>
    Private Sub ClearOpenMovementEditorWindows()
        For Each w As System.Windows.Window In System.Windows.Application.Current.Windows
            If TypeOf (w) Is MovementEditorWindow Then
                CType(w, MovementEditorWindow).Content = New NullGoableEditorVM()
            End If
        Next
    End Sub

End Class

End Namespace
