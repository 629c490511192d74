' Removes the preset passed as the command parameter from the show's preset list. It is disabled
' in run-only mode and otherwise always enabled.
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore

Namespace Commands
Public Class DeletePresetCommand
    Implements ICommand

    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
        If Show.Instance.RunOnlyMode Then Return False
        Return True
    End Function

    Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements ICommand.CanExecuteChanged

    Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
        Dim selectedPreset As Preset
        ' The parameter is converted to Preset implicitly, so a non-Preset argument fails here at
        ' run time.
        selectedPreset = parameter
        Show.Instance.Presets.Remove(selectedPreset)
    End Sub

    Public Overrides Function ToString() As String
        Return "Edit Preset Command"
    End Function

End Class
End Namespace
