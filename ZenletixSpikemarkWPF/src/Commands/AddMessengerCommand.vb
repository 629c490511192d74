' WPF command that logs each execution, then adds a new messenger to the show's stagehands and
' selects it; it is unavailable while the show is in run-only mode.
Imports System.Windows.Input

Namespace Commands
    Public Class AddMessengerCommand
        Implements ICommand
        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Sub Execute(parameter As Object) Implements ICommand.Execute
            ActivityLog.Instance.AddLogItem(New LogItem(Me, "Executed", TraceEventType.Information))
            ' The new messenger is made the selected stagehand right away.
            SpikemarkCore.Show.Instance.SelectedStagehand = SpikemarkCore.Show.Instance.Stagehands.AddNewMessenger
        End Sub

        ''' <summary>
        ''' Adding is blocked only in run-only mode.
        ''' </summary>
        Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            If SpikemarkCore.Show.Instance.RunOnlyMode Then
                Return False
            Else
                Return True
            End If
        End Function

        Public Overrides Function ToString() As String
            Return "Add Messenger Command"
        End Function
    End Class
End Namespace
