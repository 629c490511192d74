' Adds a new FX stagehand to the show, logs the action and selects the new FX; the command is
' unavailable in run-only mode.
Imports Zenletix.SpikemarkCore
Namespace Commands
Public Class AddFxCommand
    Implements System.Windows.Input.ICommand
    Public Function CanExecute(ByVal parameter As Object) As Boolean _
         Implements System.Windows.Input.ICommand.CanExecute
        If Show.Instance.RunOnlyMode Then Return False

        Return True
    End Function

    Public Event CanExecuteChanged(sender As Object, e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

    Public Sub Execute(parameter As Object) Implements System.Windows.Input.ICommand.Execute
        'Called to create new FX Group
        ActivityLog.Instance.AddLogItem(New LogItem(Me, "Executed", TraceEventType.Information))
        ' AddNewFx returns the stagehand it created, and that stagehand becomes the show's
        ' selection at once.
        Show.Instance.SelectedStagehand = Show.Instance.Stagehands.AddNewFx()
    End Sub
    Public Overrides Function ToString() As String
        Return "Add Stagehand FX Command"
    End Function
End Class
End Namespace
