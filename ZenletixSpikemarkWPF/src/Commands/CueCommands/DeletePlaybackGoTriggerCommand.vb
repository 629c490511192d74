' Deletes the one PlaybackGoTrigger fixed at construction and ignores the command parameter in
' both CanExecute and Execute. The constructor subscribes to the trigger's PropertyChanged, so a
' change of State makes controls requery CanExecute. Deletion is disabled while the trigger is
' running or its executee sequence is running. When that sequence has any secondary executor,
' deletion is refused with a log warning and a message box.
Imports System.ComponentModel
Imports System.Windows
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkCore.Triggers
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkWPF.ViewModels

Namespace Commands.CueCommands
Public Class DeletePlaybackGoTriggerCommand
  Inherits SecuredCommand

  Private _Name As String = "Delete Playback Go Trigger"
  Private _trigger As PlaybackGoTrigger

  Public Sub New(ByVal pbt As PlaybackGoTrigger)
    ' A Nothing trigger is still stored; CanDelete then returns False and SecureExecute does
    ' nothing.
    _trigger = pbt
    If (Not _trigger Is Nothing) Then
      AddHandler _trigger.PropertyChanged, AddressOf HandleTriggerPropertyChanged
    End If
  End Sub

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
    If Not _trigger Is Nothing Then
      Dim dep As Sequence = TryCast(_trigger.Executee, Sequence)
      If Not dep Is Nothing Then
        ' A count above zero means the sequence is part of a preset, so removal stops here before
        ' anything is changed.
        If dep.SecondaryExecutorCount() > 0 Then
          ActivityLog.LogWarn("Delete trigger command", "Can't delete trigger while it is part of a preset")
          MsgBox("Cannot delete trigger while it is part of a preset. Delete the preset first.", vbOKOnly, "Spikemark")
          Return
        End If
      End If
      ActivityLog.LogInfo("Delete trigger command", String.Format("deleting {0}", _trigger.Name))
      Try
        ' If the trigger has no executor, the cast yields Nothing and Children throws. The catch
        ' treats that as the cue already being gone.
        CType(_trigger.Executor, Cue).Children.Remove(_trigger)
      Catch e As NullReferenceException
        ' already deleted the containing cue
      End Try

      ClearOpenMovementEditorWindows()
    End If
  End Sub

  Private Sub ClearOpenMovementEditorWindows()
    For Each wnd As Window In System.Windows.Application.Current.Windows
      If TypeOf (wnd) Is MovementEditorWindow Then
        CType(wnd, MovementEditorWindow).Content = New NullGoableEditorVM()
      End If
    Next
  End Sub

  Private Sub HandleTriggerPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
    If e.PropertyName = "State" Then RaiseCanExecuteChanged(Nothing, Nothing)
  End Sub

  Private Function CanDelete(ByVal parameter As Object) As Boolean
    If _trigger Is Nothing Then Return False
    Dim dep As Sequence = TryCast(_trigger.Executee, Sequence)
    If Not dep Is Nothing Then
      If dep.State.IsRunning Then
        Return False
      End If
    End If
    Return Not _trigger.State.IsRunning
  End Function

End Class
End Namespace
