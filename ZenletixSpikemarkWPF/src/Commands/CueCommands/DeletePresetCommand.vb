' Removes a preset from the show's preset list. The command is refused in run-only mode or when
' the parameter is not a Preset.
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore


Namespace Commands.CueCommands
Public Class DeletePresetCommand : Implements ICommand

#Region "ICommand implementation"
    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
        If Show.Instance.RunOnlyMode Then Return False

        If Not TypeOf parameter Is Preset Then Return False

        Return True
    End Function

    Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
        ' Execute does no type check of its own. The cast relies on CanExecute having accepted
        ' only Preset parameters.
        Dim pst As Preset = CType(parameter, Preset)
        Show.Instance.Presets.Remove(pst)
    End Sub

    Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As EventArgs) Implements ICommand.CanExecuteChanged
#End Region

    Public Overrides Function ToString() As String
        Return "Edit Preset Command"
    End Function

End Class
End Namespace
