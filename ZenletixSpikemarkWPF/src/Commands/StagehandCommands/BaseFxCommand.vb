' Base for commands that act on a selected Fx. On any selection manager PropertyChanged it recasts
' the single selected stagehand's backing object to Fx and raises CanExecuteChanged. CanExecute is
' true exactly when that cast produced an Fx.
Imports System.ComponentModel
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels

Namespace Commands.StagehandCommands
Public MustInherit Class BaseFxCommand
    Inherits BaseCommand

    Public Sub New(ByVal selectionManager As Object)
        ' CType throws InvalidCastException if the argument does not implement
        ' IStagehandSelectionManager.
        Me._SelectionManager = CType(selectionManager, IStagehandSelectionManager)
        AddHandler Me._SelectionManager.PropertyChanged, AddressOf Me.SingleStagehandSelectionChanged
    End Sub

    Protected ReadOnly Property SelectionManager As IStagehandSelectionManager

    Protected Property SelectedFx As Fx

    Protected Overridable Sub SingleStagehandSelectionChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        ' There is no property-name filter here, so every change on the selection manager
        ' re-evaluates SelectedFx.
        If Me.SelectionManager.SelectedStagehand Is Nothing Then
            Me.SelectedFx = Nothing
        Else
            Me.SelectedFx = TryCast(Me.SelectionManager.SelectedStagehand.BackingStagehand, Fx)
        End If

        Me.RaiseCanExecuteChanged(Me, Nothing)
    End Sub

    Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
        If Me.SelectedFx Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

End Class
End Namespace
