' Duplicates the selected cue. A new cue with the next free ID is numbered through a dialog,
' inserted in order, selected, and then filled from the original cue. The command follows the
' show's property changes, so its enabled state tracks the selection, and it is off in run-only
' mode.
Imports System.ComponentModel
Imports Zenletix.SpikemarkCore
Namespace Commands

    Public Class DuplicateCueCommand
        Implements System.Windows.Input.ICommand
        Public Sub New()

            AddHandler Show.Instance.PropertyChanged, AddressOf ShowChanged
        End Sub
        Public Function CanExecute(ByVal parameter As Object) As Boolean _
         Implements System.Windows.Input.ICommand.CanExecute
            If Show.Instance.RunOnlyMode Then Return False

            Return Not Show.Instance.CueSelectionManager.SelectedCue Is Nothing

        End Function

        Public Event CanExecuteChanged(sender As Object, e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

        Public Sub Execute(parameter As Object) Implements System.Windows.Input.ICommand.Execute
            ' The source cue is taken before the dialog opens, so the copy comes from the cue that
            ' was selected when the command ran.
            Dim c As Cue = Show.Instance.CueSelectionManager.SelectedCue
            Dim newC As New Cue(Show.Instance.Cues, Show.Instance.Cues.GetNextNewValidID())

            Dim d As New CueNumberDialog(newC)
            If d.ShowDialog().GetValueOrDefault Then
                Try
                    ActivityLog.Instance.AddLogItem(New LogItem(Me, "Executed", TraceEventType.Information))

                    Show.Instance.Cues.InsertOrdered(newC)
                    Show.Instance.CueSelectionManager.SelectedCue = newC
                    ' CopyFrom runs only after InsertOrdered succeeds, so a number that the list
                    ' rejects stops the command before anything is copied.
                    newC.CopyFrom(c)
                Catch ex As InvalidOperationException
                    MessageBox.Show(ex.Message, "Error duplicating cue.", MessageBoxButton.OK, MessageBoxImage.Warning, MessageBoxResult.OK, Nothing)
                End Try
            End If

        End Sub

        Private Sub ShowChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)

            ' Raising CanExecuteChanged here makes bound controls call CanExecute again when the
            ' selection changes.
            If e.PropertyName.Equals("SelectedCue") Then
                RaiseEvent CanExecuteChanged(Me, New EventArgs())
            End If
        End Sub
        Public Overrides Function ToString() As String
            Return "Duplicate Cue Command"
        End Function
    End Class

End Namespace
