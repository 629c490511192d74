' Saves the selected stagehand to a .mtr file when it is a Motor. Execute asks for a path, then
' gives a Disk persistence object a Version2MotorExport strategy built around that motor and
' saves.
Imports System.Windows.Input
Imports System.ComponentModel
Imports Microsoft.Win32
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Persistence.V2

Namespace Commands
	''' <summary>
	''' Exports a motor to a file
	''' </summary>
	Public Class ExportMotorCommand
		Implements ICommand

		Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

		Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
			Return TypeOf Show.Instance.SelectedStagehand Is Motor
		End Function


		Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
			Dim ofd As SaveFileDialog = New SaveFileDialog
			ofd.Filter = "Motor Files (*.mtr)|*.mtr"


			' ShowDialog returns a nullable Boolean. Only a confirmed dialog (True) logs and
			' saves. Cancel or closing the dialog does nothing.
			If ofd.ShowDialog Then
				SpikemarkCore.ActivityLog.Instance.AddLogItem(New SpikemarkCore.LogItem(Me, "Executed", TraceEventType.Information))
				' Like the type test in CanExecute, this conversion expects a Motor. Any other
				' selection throws here.
				Dim motor As Motor = Show.Instance.SelectedStagehand
				Dim strategy As SpikemarkCore.Persistence.V2.Version2MotorExport = New Version2MotorExport(motor)
				Dim persistence As New SpikemarkCore.Persistence.Disk(ofd.FileName)
				persistence.Saver = strategy
				persistence.Save()
			End If

		End Sub

		''' <summary>
		''' Once attached to a PropertyChanged event, re-queries CanExecute only when
		''' SelectedStagehand changes.
		''' </summary>
		Public Sub ShowChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
			If e.PropertyName = "SelectedStagehand" Then
				RaiseEvent CanExecuteChanged(Me, New EventArgs)
			End If
		End Sub

		Public Overrides Function ToString() As String
			Return "Export Motor Command"
		End Function
	End Class
End Namespace
