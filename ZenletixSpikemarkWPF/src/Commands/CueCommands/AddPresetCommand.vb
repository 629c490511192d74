' Opens the preset-creation dialog for a cue, taking the cue from the command parameter or,
' failing that, from the selection manager's selected cue. It listens to the selection manager's
' property changes so that bound controls re-query availability when the selected cue changes.
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore

Namespace Commands.CueCommands
Public Class AddPresetCommand : Implements ICommand
    Private ReadOnly _cueSelectionManager As ICueSelectionManager

    Public Sub New(ByVal cueSelectionManager As ICueSelectionManager)
        _cueSelectionManager = cueSelectionManager
        ' The manager is cast to INotifyPropertyChanged here, so the object passed in must
        ' implement that interface as well as ICueSelectionManager.
        AddHandler CType(_cueSelectionManager, System.ComponentModel.INotifyPropertyChanged).PropertyChanged, AddressOf HandleCueSelectionManagerPropertyChanged

    End Sub

#Region "ICommand implementation"
    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
        Dim ret As Boolean

        If _cueSelectionManager.IsRunOnlyMode Then
            ret = False
        Else
            Dim mov As Cue = TryCast(parameter, Cue)
            ' A Cue parameter wins. Any other parameter, including Nothing, falls back to the
            ' selected cue, so the command is enabled with no parameter as long as a cue is
            ' selected.
            mov = If(mov Is Nothing, _cueSelectionManager.SelectedCue, mov)
            ret = Not mov Is Nothing
        End If

        Return ret
    End Function

    Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
        Dim cue As Cue = TryCast(parameter, Cue)
        cue = If(cue Is Nothing, _cueSelectionManager.SelectedCue, cue)

        Dim cpDialog As New CreatePresetDialog(cue)
        cpDialog.Owner = Application.MainWindow
        cpDialog.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner

        ' Modal: Execute returns only after the dialog closes. The owner is set first so the
        ' dialog opens centred over the main window.
        cpDialog.ShowDialog()
    End Sub

    Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As EventArgs) Implements ICommand.CanExecuteChanged
#End Region

#Region "HandleCueSelectionManagerPropertyChanged"
    Private Sub HandleCueSelectionManagerPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' SelectedCue is the one property that raises CanExecuteChanged here. A switch into
        ' run-only mode on its own does not prompt a re-query.
        If e.PropertyName.Equals("SelectedCue") Then
            RaiseEvent CanExecuteChanged(Me, New EventArgs())
        End If
    End Sub
#End Region

    Public Overrides Function ToString() As String
        Return "Add Preset"
    End Function
End Class
End Namespace
