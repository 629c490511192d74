Imports System.Windows.Input
Imports Zenletix.SpikemarkCore


Namespace Commands.CueCommands
Public Class EditPresetCommand : Implements ICommand

#Region "ICommand implementation"
    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
        If Show.Instance.RunOnlyMode Then Return False

        ' Only a Preset parameter enables it; Nothing gives False.
        If Not TypeOf parameter Is Preset Then Return False

        Return True
    End Function

    Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
        Dim pst As Preset = CType(parameter, Preset)

        ' Same dialog as adding a preset, given the existing preset. It is modal, with no owner or
        ' start location set.
        Dim cpDialog As New CreatePresetDialog(pst)

        cpDialog.ShowDialog()
    End Sub

    Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As EventArgs) Implements ICommand.CanExecuteChanged
#End Region

    Public Overrides Function ToString() As String
        Return "Edit Preset Command"
    End Function
End Class
End Namespace
