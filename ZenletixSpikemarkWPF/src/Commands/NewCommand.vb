Imports System.Windows.Input
Imports Zenletix.SpikemarkCore.Show

Namespace Commands
	Public Class NewCommand
		Implements ICommand
		Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

		Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
			Return True
		End Function


		Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
			' The entry is logged before the prompt, so a New that is cancelled at the prompt is
			' still recorded.
			SpikemarkCore.ActivityLog.Instance.AddLogItem(New SpikemarkCore.LogItem(Me, "Executed", TraceEventType.Information))
			' Instance here is Show.Instance, through the Imports of Zenletix.SpikemarkCore.Show.
			If Instance.IsDirty Then
				Dim saveChangedDialog As SaveChangesDialog = New SaveChangesDialog
				saveChangedDialog.ShowDialog()
				' After saving, the show is cleared unless it still has no file name (Save As was
				' cancelled). A cancelled prompt matches neither branch and keeps the show.
				If saveChangedDialog.SaveResult = SaveChangesDialog.SaveChanges.SaveChanges Then
					If BrararenCommands.Instance.SaveCmd.CanExecute(Nothing) Then
						BrararenCommands.Instance.SaveCmd.Execute(Nothing)
					Else
						BrararenCommands.Instance.SaveAsCmd.Execute(Nothing)
					End If

					If String.IsNullOrEmpty(Instance.FileName) Then Return
					Instance.ClearShow()
				End If
				If saveChangedDialog.SaveResult = SaveChangesDialog.SaveChanges.Discard Then
					Instance.ClearShow()
				End If
			Else
				Instance.ClearShow()
			End If
		End Sub

        Public Overrides Function ToString() As String
            Return "New Command"
        End Function
	End Class
End Namespace
