' Advances the Go button to the next cue through Show.Instance.SelectionManager, and is enabled
' only while that manager reports a current selection. The constructor subscribes to the
' CueSelectionManager's PropertyChanged, so a CurrentCue change re-queries CanExecute. Because the
' constructor reads Show.Instance, the show must exist first.
Imports System.Windows.Input
Imports System.ComponentModel
Imports Zenletix.SpikemarkCore


Namespace Commands
	Public Class NextCueCommand
		Implements ICommand

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Sub New()
            AddHandler Show.Instance.CueSelectionManager.PropertyChanged, AddressOf ShowChanged
        End Sub

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return Show.Instance.SelectionManager.IsCurrentSelectionSet()
        End Function

        Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            SpikemarkCore.ActivityLog.Instance.AddLogItem(New SpikemarkCore.LogItem(Me, "Executed", TraceEventType.Information))
            Show.Instance.SelectionManager.LoadNextForGoButton()
        End Sub

        ''' <summary>
        ''' Only CurrentCue raises CanExecuteChanged. Every other property name is ignored.
        ''' </summary>
        Private Sub ShowChanged(sender As Object, e As PropertyChangedEventArgs)
            If e.PropertyName.Equals("CurrentCue") Then
                RaiseEvent CanExecuteChanged(Me, New EventArgs)
            End If
        End Sub

        Public Overrides Function ToString() As String
            Return "Next Cue Command"
        End Function
	End Class
End Namespace
