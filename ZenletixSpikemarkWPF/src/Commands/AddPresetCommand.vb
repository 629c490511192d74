' Opens the preset-creation dialog for the selected cue. The constructor listens to the Show's
' property changes and raises CanExecuteChanged when "SelectedCue" changes, so bound controls
' re-check whether a cue is selected. Run-only mode disables the command.
Imports System.Windows.Input
Imports System.ComponentModel
Imports Zenletix.SpikemarkCore

Namespace Commands
Public Class AddPresetCommand
    Implements ICommand

    Public Sub New()
        AddHandler (CType(Show.Instance, INotifyPropertyChanged)).PropertyChanged, AddressOf ShowChanged
    End Sub

#Region "ICommand Members"
    Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements ICommand.CanExecuteChanged

    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
        If Show.Instance.RunOnlyMode Then
            Return False
        Else
            ' Outside run-only mode, the command is enabled exactly when the cue selection manager
            ' has a selected cue.
            Return Not (Show.Instance.CueSelectionManager.SelectedCue Is Nothing)
        End If
    End Function

    Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
        Dim dialog As New CreatePresetDialog(Show.Instance.CueSelectionManager.SelectedCue)
        ' Owning the dialog by the main window keeps it above that window. ShowDialog blocks until
        ' the dialog closes.
        dialog.Owner = My.Application.MainWindow
        dialog.ShowDialog()
    End Sub
#End Region

    Private Sub ShowChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        ' Only this property name triggers a re-query; all other changes are ignored.
        If e.PropertyName.Equals("SelectedCue") Then
            RaiseEvent CanExecuteChanged(Me, New EventArgs)
        End If
    End Sub

    Public Overrides Function ToString() As String
        Return "Add Preset"
    End Function


End Class
End Namespace
