' Opens a group motion dialog for the currently selected stagehands. SecureCanExecute disables the
' command in run-only show mode. Otherwise it requires every selected stagehand to be backed by a
' Motor and to have no parent. SecureExecute, gated by the "Axis Editor" permission, copies the
' selection into a list and passes it to a modeless dialog owned by the main window.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports System.Windows
Imports ZENLETIX.Logging

Namespace Commands.StagehandCommands
Public Class AddMotorToGroupCommand
    Inherits SecuredCommand

    Public Sub New(ByVal selectionManager As IStagehandSelectionManager)
        MyBase.New()
        _selectionManager = selectionManager
    End Sub

    Private _selectionManager As IStagehandSelectionManager

    Private _Name As String = "Add Motor To Group"

    Protected Overrides ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    Protected Overrides Function SecureCanExecute(ByVal parameter As Object) As Boolean
        If Show.Instance.RunOnlyMode Then
            Return False
        End If

        ' All returns True for an empty sequence, so with nothing selected both checks pass and
        ' the command is enabled; SecureExecute's count check then makes running it a no-op.
        Dim allMotors = Me._selectionManager.SelectedStagehands.All(
            Function(stagehandVM) TypeOf stagehandVM.BackingStagehand Is Motor)

        ' A single selected stagehand that has a parent makes the whole command unavailable.
        Dim allFree = Me._selectionManager.SelectedStagehands.All(
            Function(stagehandVM) Not stagehandVM.HasParent)

        Return allMotors AndAlso allFree
    End Function

    <AuthorizationAspect(PermissionName:="Axis Editor")>
    Protected Overrides Sub SecureExecute(ByVal parameter As Object)
        If (Me._selectionManager.SelectedStagehands.Count < 1) Then
            Exit Sub
        End If

        ' ToList builds a new list, so the dialog receives the selection as it was at this moment.
        Dim stagehandList As List(Of StagehandVM) = Me._selectionManager.SelectedStagehands.ToList()

        Dim groupMotionDialog As New GroupMotionDialog(stagehandList)
        groupMotionDialog.Owner = Application.Current.MainWindow
        ' Show returns at once rather than waiting for the dialog to close, so the log entry below
        ' is written while the dialog is still open.
        groupMotionDialog.Show()

        ActivityLog.LogInfo(Me, "Execute")

    End Sub

    Public Overrides Function ToString() As String
        Return "Add Motor To Group Command"
    End Function

End Class
End Namespace
