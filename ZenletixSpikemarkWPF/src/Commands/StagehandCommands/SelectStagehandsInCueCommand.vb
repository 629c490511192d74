' Replaces the stagehand selection with the stagehands that a cue moves. The cue view model
' arrives as the parameter, and each movement's stagehand is matched by reference to a stagehand
' view model before being added to the selection manager.
Imports System.Windows.Input
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports Zenletix.SpikemarkCore

Namespace Commands.StagehandCommands
Public Class SelectStagehandsInCueCommand : Implements ICommand
    Private ReadOnly _selectionManager As IStagehandSelectionManager

    Public Sub New(ByVal selectionManager As IStagehandSelectionManager)
        _selectionManager = selectionManager
    End Sub

#Region "ICommand implementation"
    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
        If Not TypeOf parameter Is CueVM Then Return False

        Return True
    End Function

    Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
        ' Clearing first makes the result depend only on this cue and not on whatever was selected
        ' before.
        _selectionManager.ClearSelection()
        ' ToList copies the cue's movements first, so the loop works on a snapshot. Each one's
        ' stagehand view model comes from the cue view model's stagehand list.
        Dim cueVm = CType(parameter, CueVM)
        For Each move In cueVm.BackingCue.GetChildrenOfType(Of SpikemarkCore.Movements.Movement)().ToList()
            Dim stagehandVm = cueVm.StagehandVMSource.FirstOrDefault(Function(s) s.BackingStagehand Is move.Stagehand)
            ' Movements whose stagehand has no view model in the cue's list are skipped.
            If stagehandVm Is Nothing Then Continue For
            ' A child's parent is added the first time one of its children appears, and later
            ' children are then added themselves. For example, with children A and B of group G, A
            ' adds G and B adds B.
            If stagehandVm.HasParent AndAlso Not _selectionManager.SelectedStagehands.Contains(stagehandVm.ParentVm) Then
                _selectionManager.AddToSelection(stagehandVm.ParentVm)
            Else
                _selectionManager.AddToSelection(stagehandVm)
            End If
        Next
    End Sub

    Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As EventArgs) Implements ICommand.CanExecuteChanged
#End Region

End Class
End Namespace
