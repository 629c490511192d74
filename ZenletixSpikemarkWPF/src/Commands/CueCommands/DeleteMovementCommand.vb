' Deletes a movement from the sequence step or group movement that executes it, logs the deletion
' and resets every open movement editor window. CanDelete only requires the parameter to be a
' Movement whose state is not running. Unlike the sequence step commands, it does not check
' IsLoaded.
Imports System.ComponentModel
Imports System.Windows
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkCore.Movements
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkWPF.ViewModels

Namespace Commands.CueCommands
Public Class DeleteMovementCommand
  Inherits SecuredCommand

  Private _Name As String = "Delete Movement"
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
    Dim m As Movement = TryCast(param, Movement)
    If Not m Is Nothing Then
      ActivityLog.LogInfo("Delete movement command", String.Format("deleting {0}", m.Name))
      Dim sst As SequenceStep = TryCast(m.Executor, SequenceStep)
      If Not sst Is Nothing Then
        sst.Children.Remove(m)
      End If

      ' For a movement inside a group, the whole group is removed from the group's own executor,
      ' which is cast to SequenceStep. A Nothing executor makes Children throw a
      ' NullReferenceException, which is swallowed here.
      Dim gr As GroupMovement = TryCast(m.Executor, GroupMovement)
      If Not gr Is Nothing Then
        Try
          CType(gr.Executor, SequenceStep).Children.Remove(gr)
        Catch e As NullReferenceException
          ' already deleted the containing sequence step
        End Try
      End If
      ClearOpenMovementEditorWindows()
    End If
  End Sub

  ''' <summary>
  ''' Raises CanExecuteChanged with no sender or arguments so that bound controls requery CanDelete.
  ''' </summary>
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
    Dim m As Movement = TryCast(parameter, Movement)
    If m Is Nothing Then
      Return False
    End If
    Return Not m.State.IsRunning
  End Function

End Class
End Namespace
