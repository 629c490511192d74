' Creates a new cue with the next free ID and lets the user set its number in a dialog owned by
' the main window. Only when that dialog is confirmed is the cue inserted into the show's cue list
' in order and selected. The command is disabled in run-only mode.
Imports Zenletix.SpikemarkCore
Namespace Commands
Public Class AddCueCommand
    Implements System.Windows.Input.ICommand
    Public Function CanExecute(ByVal parameter As Object) As Boolean _
         Implements System.Windows.Input.ICommand.CanExecute
        If Show.Instance.RunOnlyMode Then Return False

        Return True
    End Function

    Public Event CanExecuteChanged(sender As Object, e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

    Public Sub Execute(parameter As Object) Implements System.Windows.Input.ICommand.Execute
        ' The ID is taken from the list before the dialog opens, so the dialog starts from a
        ' valid, unused number.
        Dim c As New Cue(show.instance.Cues, show.instance.Cues.GetNextNewValidID())
        Dim d As New CueNumberDialog(c)
        d.Owner = My.Application.MainWindow
        If d.ShowDialog().GetValueOrDefault Then
            Try
                ActivityLog.Instance.AddLogItem(New LogItem(Me, "Executed", TraceEventType.Information))

                Show.Instance.Cues.InsertOrdered(c)
                Show.Instance.CueSelectionManager.SelectedCue = c
            Catch ex As InvalidOperationException
                MessageBox.Show(ex.Message, "Error adding cue.", MessageBoxButton.OK, MessageBoxImage.Warning, MessageBoxResult.OK, Nothing)
            End Try
        End If

    End Sub
    Public Overrides Function ToString() As String
        Return "Add Cue Command"
    End Function
End Class
End Namespace
