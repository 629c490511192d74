' Sets the stagehand inactive while the action is active and active again when it is deactivated,
' logging each switch; with no stagehand both steps do nothing.
Imports ZENLETIX.Logging

Namespace FxActions
Public Class DeactivateStagehandFxAction
  Inherits AbstractStagehandFxAction

  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub New(ByVal stagehand As Stagehand)
    MyBase.New(stagehand)
  End Sub

  Protected Overrides Sub ActivatedAction()
    If MyBase.Stagehand IsNot Nothing Then
      ActivityLog.LogInfo(Me, $"Deactivating {MyBase.Stagehand.Name}")
      _stagehand.Active = False
    End If
  End Sub

  Protected Overrides Sub DeactivatedAction()
    If MyBase.Stagehand IsNot Nothing Then
      ActivityLog.LogInfo(Me, $"Activating {MyBase.Stagehand.Name}")
      ' Restores Active to True rather than to an earlier value, so a stagehand already inactive
      ' before activation comes back active.
      _stagehand.Active = True
    End If
  End Sub

  Public Overrides Function ToString() As String
    Dim name As String = If(_stagehand IsNot Nothing, _stagehand.Name, "Nothing")
    Return $"Deactivate StagehandSim: {name}"
  End Function
End Class
End Namespace
