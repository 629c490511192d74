' Clears the stagehand selection held by a selection manager, and is enabled only while something
' is selected. The constructor subscribes to the manager's property notifications, so bound
' controls re-query the enabled state whenever the selection changes.
Imports System.Windows.Input
Imports ZENLETIX.Logging

Namespace Commands
Public Class ClearStagehandSelectionCommand
    Implements ICommand

    Private _selectionManager As ViewModels.IStagehandSelectionManager

    Public Sub New(ByVal selectionManager As ViewModels.IStagehandSelectionManager)
        _selectionManager = selectionManager
        AddHandler _selectionManager.PropertyChanged, AddressOf SelectionChanged
    End Sub

    Private Sub SelectionChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Other property changes are ignored. This string must match the manager's property name
        ' exactly, or the enabled state never refreshes.
        If e.PropertyName = "SelectedStagehand" Then
            RaiseEvent CanExecuteChanged(Me, Nothing)
        End If
    End Sub

    Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        ActivityLog.LogInfo("Clear Stagehand Selection Command", "Execute")
        _selectionManager.SelectedStagehand = Nothing
    End Sub

    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        Return _selectionManager.SelectedStagehand IsNot Nothing
    End Function
End Class
End Namespace
