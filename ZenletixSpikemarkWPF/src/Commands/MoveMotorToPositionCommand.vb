' Opens a move-to-position dialog for the selected stagehand, but only when that stagehand is a
' single motor or a motor group.
Imports Zenletix.SpikemarkCore
Namespace Commands
Public Class MoveMotorToPositionCommand
    Implements System.Windows.Input.ICommand
    Public Function CanExecute(ByVal parameter As Object) As Boolean _
         Implements System.Windows.Input.ICommand.CanExecute
        ' TypeOf on Nothing is False, so the command is disabled when no stagehand is selected.
        If TypeOf (Show.Instance.SelectedStagehand) Is Zenletix.SpikemarkCore.Motor Then
            Return True
        ElseIf TypeOf (Show.Instance.SelectedStagehand) Is Zenletix.SpikemarkCore.MotorGroup Then
            Return True
        End If
        Return False
    End Function

    Public Event CanExecuteChanged(sender As Object, e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

    Public Sub Execute(parameter As Object) Implements System.Windows.Input.ICommand.Execute
        Dim dlg As New MoveToPositionDialog(show.instance.SelectedStagehand)
        dlg.Owner = My.Application.MainWindow
        ' Show, unlike ShowDialog, opens the dialog modeless, so Execute returns at once while the
        ' owned dialog stays above the main window.
        dlg.Show()


    End Sub
    Public Overrides Function ToString() As String
        Return "Move Motor To Position Command"
    End Function
End Class
End Namespace
