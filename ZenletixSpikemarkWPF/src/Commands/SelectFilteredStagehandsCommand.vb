' Replaces the current stagehand selection with every item in a filtered list supplied at
' construction. The command is always executable. Execute clears the selection manager, then adds
' each stagehand from the list in order.
Imports System.Windows.Input
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports Zenletix.SpikemarkWPF.ViewModels
Imports ZENLETIX.Logging

Namespace Commands
    Public Class SelectFilteredStagehandsCommand
        Implements ICommand

        Private ReadOnly _selectionManager As IStagehandSelectionManager
        ''' <summary>
        ''' Only the list reference is stored, so Execute sees whatever the list holds at the moment
        ''' it runs.
        ''' </summary>
        Private ReadOnly _filteredStagehandSource As IList(Of StagehandVM)

        Public Sub New(ByVal selectionManager As IStagehandSelectionManager, ByVal filteredStagehandSource As IList(Of StagehandVM))
            _selectionManager = selectionManager
            _filteredStagehandSource = filteredStagehandSource
        End Sub

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
            Return True
        End Function

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
            ActivityLog.LogInfo("Select Filtered Stagehands Command", "Execute")
            ' Clearing first makes the result exactly the filtered set rather than a union with
            ' the earlier selection.
            _selectionManager.ClearSelection()
            ' ToList copies the items before looping, so AddToSelection calls cannot disturb the
            ' enumeration even if they change the source list.
            For Each s In _filteredStagehandSource.ToList
                _selectionManager.AddToSelection(s)
            Next
        End Sub

    End Class
End Namespace
