' Adds a new motor stagehand to the show, logs the action and selects the new motor; the command
' is unavailable in run-only mode.
Imports Zenletix.SpikemarkCore
Namespace Commands
Public Class AddMotorCommand
    Implements System.Windows.Input.ICommand
    Public Function CanExecute(ByVal parameter As Object) As Boolean _
         Implements System.Windows.Input.ICommand.CanExecute
        If Show.Instance.RunOnlyMode Then Return False

        Return True
    End Function

    Public Event CanExecuteChanged(sender As Object, e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

    Public Sub Execute(parameter As Object) Implements System.Windows.Input.ICommand.Execute
        ' Motor
        ActivityLog.Instance.AddLogItem(New LogItem(Me, "Executed", TraceEventType.Information))
        ' AddNewMotor returns the motor it created, and that motor becomes the show's selection at
        ' once.
        Show.Instance.SelectedStagehand = Show.Instance.Stagehands.AddNewMotor()
    End Sub
    Public Overrides Function ToString() As String
        Return "Add Motor Command"
    End Function
End Class
End Namespace
