' Command that closes the connection of every selected stagehand. It listens to the selection
' collection and raises CanExecuteChanged on each change, so bound controls re-query availability.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels
Imports System.Collections.Specialized
Imports System.Windows.Input
Imports ZENLETIX.Logging

Namespace Commands.StagehandCommands
    Public Class DisconnectStagehandCommand : Implements ICommand

        Public Sub New(ByVal selectionManager As IStagehandSelectionManager)
            _selectionManager = selectionManager
            AddHandler _selectionManager.SelectedStagehands.CollectionChanged, AddressOf SelectionChanged
        End Sub

        Private Sub SelectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
            ' Passing Nothing as event args is enough here; listeners only need the notice to
            ' re-query CanExecute.
            RaiseEvent CanExecuteChanged(Me, Nothing)
        End Sub

        Public Event CanExecuteChanged(sender As Object, e As EventArgs) Implements ICommand.CanExecuteChanged

        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            ' Availability checks the single SelectedStagehand, while execution walks the whole
            ' SelectedStagehands collection.
            Return _selectionManager.SelectedStagehand IsNot Nothing
        End Function

        Public Sub Execute(parameter As Object) Implements ICommand.Execute
            ActivityLog.LogInfo(Me, "Executed")
            ' Iterating a copy keeps the loop stable if disconnecting alters the selection.
            For Each item In _selectionManager.SelectedStagehands.ToList()
                item.BackingStagehand.Connection.Disconnect()
            Next
        End Sub

        Public Overrides Function ToString() As String
            Return "Disconnect Stagehand Command"
        End Function

        Private ReadOnly _selectionManager As IStagehandSelectionManager
    End Class
End Namespace
