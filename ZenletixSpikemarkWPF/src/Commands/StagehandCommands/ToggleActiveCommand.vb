' Flips the Active flag of a stagehand. It prefers the selection manager's current selection and
' uses the command parameter only when nothing is selected. Execution is gated by the "Stagehand
' Active" authorization aspect, while SecureCanExecute always returns True, so the command stays
' enabled whatever the selection.
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth
Imports Zenletix.SpikemarkCore.Auth.Aspects

Namespace Commands.StagehandCommands
Public Class ToggleActiveCommand
    Inherits SecuredCommand

    Dim _selectionManager As IStagehandSelectionManager

    Public Sub New(selectionManager As IStagehandSelectionManager)
        MyBase.New()
        _selectionManager = selectionManager
    End Sub

    Private _Name As String = "Toggle Active"
    Protected Overrides ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
        Return True
    End Function

    <AuthorizationAspect(PermissionName:="Stagehand Active")>
    Protected Overrides Sub SecureExecute(parameter As Object)
        ' With a selection present, the parameter is ignored. With none, the parameter may be a
        ' StagehandVM or a bare Stagehand, and any other type, including Nothing, changes nothing.
        If _selectionManager.SelectedStagehand Is Nothing Then
            Dim targetVM As StagehandVM = TryCast(parameter, StagehandVM)
            If targetVM IsNot Nothing Then
                targetVM.BackingStagehand.Active = Not targetVM.BackingStagehand.Active
            End If

            ' This cast is tried whether or not the StagehandVM cast above succeeded, so the two
            ' checks are independent.
            Dim targetStagehand As Stagehand = TryCast(parameter, Stagehand)
            If targetStagehand IsNot Nothing Then
                targetStagehand.Active = Not targetStagehand.Active
            End If
        Else
            ' Toggles the backing model rather than the view model, matching the StagehandVM
            ' branch above.
            _selectionManager.SelectedStagehand.BackingStagehand.Active = Not _selectionManager.SelectedStagehand.BackingStagehand.Active
        End If
    End Sub

    Public Overrides Function ToString() As String
        Return "Toggle Active Command"
    End Function
End Class
End Namespace
