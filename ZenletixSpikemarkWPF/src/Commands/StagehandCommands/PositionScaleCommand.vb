' Opens the position scale dialog for the selected motor behind the "Position Scale" authorization
' aspect, passing the dialog the selection manager as well.
Imports System.Windows
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkWPF.ViewModels
Imports ZENLETIX.Logging

Namespace Commands.StagehandCommands
Public Class PositionScaleCommand
    Inherits BaseMotorCommand

    Private _Name As String = "Position Scale"

    Protected Overrides ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property


    Public Sub New(selectionManager As IStagehandSelectionManager)
        MyBase.New(selectionManager)
    End Sub

    Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
        Return True
    End Function

    <AuthorizationAspect(PermissionName:="Position Scale")>
    Protected Overrides Sub SecureExecute(parameter As Object)
        ActivityLog.LogInfo("Position Scale Command", "Execute")

        Dim dialog = New PositionScaleDialog(SelectedMotor, Me.SelectionManager)
        dialog.Owner = Application.Current.MainWindow
        ' Show is modeless and returns at once, so Execute finishes while the dialog stays open
        ' and a further run opens another dialog; the Owner keeps it in front of the main window
        ' and closes it with that window.
        dialog.Show()
    End Sub
End Class
End Namespace
