' Opens the preset dialog on the preset passed as the parameter so it can be edited. The command
' is disabled in run-only mode.
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore

Namespace Commands
Public Class EditPresetCommand
    Implements ICommand

    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
        If Show.Instance.RunOnlyMode Then Return False
        Return True
    End Function

    Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements ICommand.CanExecuteChanged

    Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
        Dim selectedPreset As Preset
        ' The implicit conversion to Preset fails at run time for any other argument type.
        selectedPreset = parameter
        Dim AddPresetDialog As New CreatePresetDialog(selectedPreset)
        ' ShowDialog blocks until the dialog closes; no Owner is set on this dialog.
        AddPresetDialog.ShowDialog()
    End Sub

    Public Overrides Function ToString() As String
        Return "Edit Preset Command"
    End Function

End Class
End Namespace
