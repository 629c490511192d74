Imports System.Windows.Input
Imports Zenletix.SpikemarkCore

Namespace Commands
	''' <summary>
	''' Command for allowing the operator to 'Jump' to a cue instead
	''' of going in order.  This is a good way to clean up the UI from
	''' unwanted cues without having to worry about being in the middle
	''' of the show and not having cues next to each other.
	''' </summary>
    Public Class JumpToCueCommand
        Implements ICommand

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return True
        End Function

        Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            ' A request made while the dialog is already open is ignored.
            If Not JumpToCueDialog.IsOpen Then
                Dim jumpToCue As New JumpToCueDialog
                ' The dialog must return True and also supply a cue. Otherwise the go button and
                ' the log are left untouched.
                If jumpToCue.ShowDialog AndAlso jumpToCue.Cue IsNot Nothing Then
                    SpikemarkCore.ActivityLog.Instance.AddLogItem(New SpikemarkCore.LogItem(Me, "Executed", TraceEventType.Information))
                    ' This goes through CueSelectionManager, whereas Next and Previous go through
                    ' SelectionManager.
                    Show.Instance.CueSelectionManager.LoadCueForGoButton(jumpToCue.Cue)
                End If
            End If
        End Sub

        Public Overrides Function ToString() As String
            Return "Jump To Cue Command"
        End Function
    End Class
End Namespace
