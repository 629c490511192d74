' Moves the Go button back to the previous cue through Show.Instance.SelectionManager, and is
' enabled only while a current selection is set. The constructor subscribes to the Show's own
' PropertyChanged, so a CurrentCue change raised by the Show re-queries CanExecute. Show.Instance
' must exist before construction.
Imports System.Windows.Input
Imports System.ComponentModel
Imports Zenletix.SpikemarkCore

Namespace Commands
	Public Class PrevCueCommand
		Implements ICommand

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Sub New()
            AddHandler Show.Instance.PropertyChanged, AddressOf ShowChanged
        End Sub

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return Show.Instance.SelectionManager.IsCurrentSelectionSet()
        End Function

        Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            SpikemarkCore.ActivityLog.Instance.AddLogItem(New SpikemarkCore.LogItem(Me, "Executed", TraceEventType.Information))
            Show.Instance.SelectionManager.LoadPreviousForGoButton()
        End Sub

        ''' <summary>
        ''' Public, so another PropertyChanged source can also be attached. Any property other than
        ''' CurrentCue is ignored.
        ''' </summary>
        Public Sub ShowChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
            If e.PropertyName.Equals("CurrentCue") Then
                RaiseEvent CanExecuteChanged(Me, New EventArgs)
            End If
        End Sub

        Public Overrides Function ToString() As String
            Return "Previous Cue Command"
        End Function
	End Class
End Namespace
