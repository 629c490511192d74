' Saves the selected stagehand to a .cue file when that stagehand is a Cue. CanExecute tests the
' type of Show.Instance.SelectedStagehand. Execute asks for a path, then hands it to a Disk
' persistence object whose Saver is a PS1_V2ExportStrategy built around the cue, and saves.
Imports System.Windows.Input
Imports System.ComponentModel
Imports Zenletix.SpikemarkCore

Namespace Commands
	''' <summary>
	''' Exports a cue to a file
	''' </summary>
	Public Class ExportCueCommand
		Implements ICommand

		Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

		Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
			' The command is enabled only when the selected stagehand is a Cue. It has no instance
			' in BrararenCommands.
			Return TypeOf Show.Instance.SelectedStagehand Is Cue
		End Function


		Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
			Dim ofd As Microsoft.Win32.SaveFileDialog = New Microsoft.Win32.SaveFileDialog
			ofd.Filter = "Cue Files (*.cue)|*.cue"


			If ofd.ShowDialog Then
				SpikemarkCore.ActivityLog.Instance.AddLogItem(New SpikemarkCore.LogItem(Me, "Executed", TraceEventType.Information))
				' This implicit conversion expects a Cue, as CanExecute checked. If another
				' stagehand is selected when Execute runs, it throws here.
				Dim cue As Cue = Show.Instance.SelectedStagehand
				Dim persistence As New SpikemarkCore.Persistence.Disk(ofd.FileName)
				persistence.Saver = New SpikemarkCore.Persistence.V2.PS1_V2ExportStrategy(cue)
				persistence.Save()
			End If
		End Sub

		''' <summary>
		''' Raises CanExecuteChanged only for SelectedStagehand changes, and only once it has been
		''' attached to a PropertyChanged event.
		''' </summary>
		Public Sub ShowChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
			If e.PropertyName = "SelectedStagehand" Then
				RaiseEvent CanExecuteChanged(Me, New EventArgs)
			End If
		End Sub

		Public Overrides Function ToString() As String
			Return "Export Cue Command"
		End Function
	End Class
End Namespace
