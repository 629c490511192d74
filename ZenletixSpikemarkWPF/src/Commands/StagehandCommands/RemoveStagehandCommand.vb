' Removes a stagehand from the show after a Yes/No confirmation. The target is the stagehand
' passed as the command parameter, or the currently selected one if no parameter is given. The
' command listens to the selection manager so that a new SelectedStagehand makes the UI re-query
' whether it can run. Execution carries an authorization attribute naming the Axis Editor
' permission.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports ZENLETIX.Logging
Imports System.ComponentModel
Imports System.Windows

Namespace Commands.StagehandCommands
Public Class RemoveStagehandCommand
    Inherits SecuredCommand


    Dim _selectionManager As IStagehandSelectionManager
    Dim _Name As String = "Delete Stagehand"

    Sub New(ByVal selectionManager As IStagehandSelectionManager)
        _selectionManager = selectionManager

        ' Subscribing here keeps enablement in step with selection changes, and ShowChanged
        ' filters them down to SelectedStagehand.
        AddHandler _selectionManager.PropertyChanged, AddressOf ShowChanged
    End Sub

    Protected Overrides ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
        ' A non-null parameter takes precedence over the selection. A stagehand that is no longer
        ' in Show.Instance.Stagehands disables the command.
        If parameter IsNot Nothing Then
            Dim vm = TryCast(parameter, StagehandVM)
            If vm IsNot Nothing Then Return Show.Instance.Stagehands.Contains(vm.BackingStagehand)
            ' Any parameter other than a StagehandVM is looked up in the collection as it is.
            Return Show.Instance.Stagehands.Contains(parameter)
        End If

        ' With no parameter and nothing selected, the command is disabled.
        If _selectionManager.SelectedStagehand Is Nothing Then Return False
        Return Show.Instance.Stagehands.Contains(_selectionManager.SelectedStagehand.BackingStagehand)
    End Function

    <AuthorizationAspect(PermissionName:="Axis Editor")>
    Protected Overrides Sub SecureExecute(parameter As Object)
        Dim vm = TryCast(parameter, StagehandVM)

        ' This mirrors SecureCanExecute: anything that is not a StagehandVM falls back to the
        ' selection.
        If vm Is Nothing Then
            vm = _selectionManager.SelectedStagehand
        End If

        ' No is the default result, so only an explicit Yes logs and removes the stagehand.
        Dim result = MessageBox.Show("Do you want to remove " & vm.Name & " from the show?  This cannot be undone.", "Remove Stagehand", MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No)
        If result = MessageBoxResult.Yes Then
            ActivityLog.LogInfo(Me, "Executed")
            Show.Instance.Stagehands.Remove(vm.BackingStagehand)
        End If

    End Sub


    Private Sub ShowChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If e.PropertyName.Equals("SelectedStagehand") Then
            RaiseCanExecuteChanged(Nothing, Nothing)
        End If
    End Sub


    Public Overrides Function ToString() As String
        Return "Remove Motor Command"
    End Function

End Class
End Namespace
