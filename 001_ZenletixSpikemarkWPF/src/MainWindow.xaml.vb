Imports System.Windows
Imports System.Windows.Input
Imports Zenletix.SpikemarkWPF.Controls.Inspector
Imports Zenletix.SpikemarkWPF.LocationControl
Imports Zenletix.SpikemarkWPF.Utils
Imports Zenletix.SpikemarkWPF.ViewModels
Imports SpikemarkCore

Imports ZENLETIX.Logging
Imports ZENLETIX.DataStructures

Partial Public Class ZENLETIXColorPicker : Inherits Window


    Public Sub New(colorPickerVM As ColorPickerVM)
        InitializeComponent()
        DataContext = colorPickerVM
    End Sub

End Class

#Region "Commands"
Public Class OpenShortcutsHelpWindowCommand : Implements ICommand

    ''' <summary>
    ''' Always True, and CanExecuteChanged is never raised, so the command stays enabled.
    ''' </summary>
    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
        Return True
    End Function

    Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

    Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
        ActivityLog.LogInfo("Open Shortcuts Help Window Command", "Execute")
        ' The owner must be set for CenterOwner to centre the dialog over the main window.
        Dim cmndwindow As New CommandsHelpWindow With {
            .Owner = Application.Current.MainWindow,
            .WindowStartupLocation = WindowStartupLocation.CenterOwner}
        ' Blocks until the help window closes; the owner cannot be used meanwhile.
        cmndwindow.ShowDialog()
    End Sub

    Public Overrides Function ToString() As String
        Return "Commands Help Window Command"
    End Function
End Class
#End Region
