' Opens a non-modal move-to-position dialog for the stagehand currently selected in the selection
' manager. The command is enabled when that stagehand's backing object is a Motor or a MotorGroup.
Imports System.Windows.Input
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkCore

Namespace Commands.StagehandCommands
Public Class MoveMotorToPositionCommand : Implements ICommand
    Private _selectionManager As StagehandSelectionManager

    Public Sub New(ByVal selectionManager As IStagehandSelectionManager)
        ' CType requires the instance to be a StagehandSelectionManager, so construction fails
        ' with an invalid cast for any other implementation of the interface.
        _selectionManager = CType(selectionManager, StagehandSelectionManager)
    End Sub

#Region "ICommand implementation"
    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
        ' The command parameter is ignored, and only the current selection decides.
        If TypeOf _selectionManager.SelectedStagehand.BackingStagehand Is Motor Then
            Return True
        ElseIf TypeOf _selectionManager.SelectedStagehand.BackingStagehand Is MotorGroup Then
            Return True
        End If

        Return False
    End Function

    Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
        Dim mvDialog As New MoveToPositionDialog(_selectionManager.SelectedStagehand)
        mvDialog.Owner = Application.Current.MainWindow
        mvDialog.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
        ' Execute returns right after showing the dialog, which the main window owns and which
        ' opens centred on it.
        mvDialog.Show()
    End Sub

    Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As EventArgs) Implements ICommand.CanExecuteChanged
#End Region

    Public Overrides Function ToString() As String
        Return "Move Motor To Position Command"
    End Function
End Class
End Namespace
