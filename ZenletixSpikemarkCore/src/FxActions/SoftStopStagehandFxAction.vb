' Asks the stagehand for a soft stop when the action is activated, logging it first; with no
' stagehand nothing happens.
Namespace FxActions
Public Class SoftStopStagehandFxAction
  Inherits AbstractStagehandFxAction

  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub New(ByVal stagehand As Stagehand)
    MyBase.New(stagehand)
  End Sub

  Protected Overrides Sub ActivatedAction()
    If MyBase.Stagehand IsNot Nothing Then
      ZENLETIX.Logging.ActivityLog.LogInfo(Me, $"Soft stopping {MyBase.Stagehand.Name}")
      _stagehand.SoftStop()
    End If
  End Sub

  ''' <summary>
  ''' Left empty: a soft stop is not undone when the action is deactivated.
  ''' </summary>
  Protected Overrides Sub DeactivatedAction()
  End Sub

  Public Overrides Function ToString() As String
    Dim name As String = If(_stagehand IsNot Nothing, _stagehand.Name, "Nothing")
    Return $"Soft Stop StagehandSim: {name}"
  End Function
End Class
End Namespace
