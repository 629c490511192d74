' Deletes a sequence step while keeping the chain of steps joined. Each step is executed either
' directly by a Sequence, as the first step, or by a trigger on the previous step. SecureExecute
' runs DeleteAMiddleStep and then DeleteTheFirstStep, but only one of them acts. The step's
' Executor is either a BaseTrigger or a Sequence, and neither method changes it. When steps are
' moved, the sequence is renumbered through RenumberSteps, and all open movement editor windows
' are reset afterwards.
Imports System.ComponentModel
Imports System.Windows
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkCore.Triggers
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkWPF.ViewModels

Namespace Commands.CueCommands
Public Class DeleteSequenceStepCommand
  Inherits SecuredCommand

  Private _Name As String = "Delete Sequence Step"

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
      ActivityLog.LogInfo("Delete sequence step command", String.Format("deleting {0}", m.Name))
      DeleteAMiddleStep(m)
      DeleteTheFirstStep(m)
      ClearOpenMovementEditorWindows()
    End If
  End Sub

  Public Sub MovementStateChanged()
    RaiseCanExecuteChanged(Nothing, Nothing)
  End Sub

  Private Sub DeleteTheFirstStep(stp As SequenceStep)
    ' if the first step has no triggers, get rid of it
    Dim dep As Sequence = TryCast(stp.Executor, Sequence)
    If Not dep Is Nothing Then
      ' Counts trigger children to choose a branch. More than one trigger keeps the step but
      ' strips its non-trigger children. No trigger removes the step outright. Exactly one trigger
      ' promotes the step it fires to be the sequence's first.
      Dim trigcount As Integer = 0
      For Each c As BaseGoable In stp.Children
        If TypeOf (c) Is BaseTrigger Then trigcount += 1
      Next
      Dim t As BaseTrigger
      If trigcount > 1 Then
        For Each bg As IGoable In stp.Children.ToList
          If TypeOf (bg) IsNot BaseTrigger Then
            stp.Children.Remove(bg)
          End If
        Next
      Else
        t = stp.Children.FirstOrDefault(Function(x) TypeOf (x) Is BaseTrigger)
        If t Is Nothing Then
          dep.Children.Remove(stp)
          Return
        End If

        ' if there is only one trigger, move it into the parent step and delete this step
        ' Move the sequence step into the sequence
        Dim nextStep As SequenceStep = CType(t.Executee, SequenceStep)
        nextStep.Executor = Nothing
        t.Executees.Remove(nextStep)
        dep.Children.Add(nextStep)
        dep.Children.Remove(stp)
        nextStep.Executor = dep
        dep.RenumberSteps()
      End If
    End If
  End Sub

  Private Sub DeleteAMiddleStep(stp As SequenceStep)
    ' if the step is not the first step in the sequence, rebase its
    ' triggers on the previous step
    Dim baset As BaseTrigger = TryCast(stp.Executor, Triggers.BaseTrigger)
    If Not baset Is Nothing Then
      Dim prevstep As SequenceStep = baset.Executor
      ' ToList takes a snapshot because the loop removes from the same collection. Each trigger is
      ' moved to the previous step and re-pointed at it, and then the trigger that fired this step
      ' is dropped from the previous step.
      For Each bg As BaseGoable In stp.Children.ToList
        If TypeOf (bg) Is Triggers.BaseTrigger Then
          Dim bst As Triggers.BaseTrigger = bg
          bst.Executor = Nothing
          ' switch the triggers to the previous step
          stp.Children.Remove(bg)
          prevstep.Children.Add(bg)
          bst.Executor = prevstep
        End If
      Next
      prevstep.Children.Remove(baset)
      Dim s As Sequence = prevstep.GetExecutorOfType(Of Sequence)(prevstep)
      If Not s Is Nothing Then
        s.RenumberSteps()
      End If
    End If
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
