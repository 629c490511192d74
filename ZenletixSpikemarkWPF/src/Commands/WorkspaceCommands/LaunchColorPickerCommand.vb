Imports System.Windows
Imports Zenletix.SpikemarkWPF.ViewModels

Namespace Commands.WorkspaceCommands
    ''' <summary>
    ''' Opens the colour picker over the main window for the given view model. The caller learns
    ''' of an accepted colour through the view model's ShouldUpdate.
    ''' </summary>
    Public Class LaunchColorPickerCommand
        Inherits BaseCommand

        Private ReadOnly _colorPickerVM As ColorPickerVM

        Public Sub New(colorPickerVM As ColorPickerVM)
            _colorPickerVM = colorPickerVM
        End Sub

        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Modal: returns once the picker is closed.
        ''' </summary>
        Public Overrides Sub Execute(ByVal param As Object)
            Dim picker As New ZENLETIXColorPicker(_colorPickerVM) With {
                .Owner = Application.Current.MainWindow,
                .WindowStartupLocation = WindowStartupLocation.CenterOwner}
            picker.ShowDialog()
        End Sub
    End Class
End Namespace
