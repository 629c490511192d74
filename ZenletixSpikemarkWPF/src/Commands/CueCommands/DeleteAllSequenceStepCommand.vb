' Removes a sequence step from whatever holds it, logs the deletion and then resets every open
' movement editor window. SecureCanExecute refuses anything that is not a SequenceStep, or whose
' state is loaded or running. SecureExecute carries the Goable Editor permission aspect and
' detaches the step in one of two ways, depending on whether its executor is a trigger or a
' sequence. MovementStateChanged lets outside code make bound controls ask CanExecute again.
Imports System.ComponentModel
Imports System.Windows
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkCore.Triggers
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkWPF.ViewModels

Namespace Commands.CueCommands
Public Class DeleteAllSequenceStepCommand
  Inherits SecuredCommand

  Private _Name As String = "Sequence Step Delete All"

  Protected Overrides ReadOnly Property Name() As String
    Get
      Return _Name
    End Get
  End Property

  Protected Overrides Function SecureCanExecute(ByVal parameter As Object) As Boolean
    Return CanDelete(parameter)
  End Function

  <AuthorizationAspect(PermissionName:="Goable Editor")>
  Protected Overrides Sub SecureExecute(ByVal param As Object)
    Dim m As SequenceStep = TryCast(param, SequenceStep)
    If Not m Is Nothing Then
      ActivityLog.LogInfo("Delete all sequence step command", String.Format("deleting {0}", m.Name))
      ' When the step hangs off a trigger, that trigger itself is taken out of its own executor's
      ' Executees, and this code leaves the step's children untouched.
      Dim stp As BaseTrigger = TryCast(m.Executor, BaseTrigger)
      If Not stp Is Nothing Then
        stp.Executor.Executees.Remove(stp)
      End If

      Dim dep As Sequence = TryCast(m.Executor, Sequence)
      If Not dep Is Nothing Then
        dep.Children.Remove(m)
      End If
      ClearOpenMovementEditorWindows()
    End If
  End Sub

  Public Sub MovementStateChanged()
    RaiseCanExecuteChanged(Nothing, Nothing)
  End Sub

  Private Sub ClearOpenMovementEditorWindows()
    For Each wnd As Window In System.Windows.Application.Current.Windows
      If TypeOf (wnd) Is MovementEditorWindow Then
        CType(wnd, MovementEditorWindow).Content = New NullGoableEditorVM()
      End If
    Next
  End Sub

  Private Function CanDelete(ByVal parameter As Object) As Boolean
    Dim m As SequenceStep = TryCast(parameter, SequenceStep)
    If m Is Nothing Then Return False
    If m.State.IsLoaded Then Return False
    Return Not m.State.IsRunning
  End Function

End Class
End Namespace
