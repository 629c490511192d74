' Opens the load cell configuration window as a modal dialog when the selected stagehand is a
' Motor; for any other stagehand the command does nothing and writes no log entry.
Imports System.Windows
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkWPF.ViewModels
Imports ZENLETIX.Logging

Namespace Commands.StagehandCommands
Public Class LoadCellConfigurationCommand
    Inherits BaseMotorCommand

    Private _Name As String = "Load Cell Configuration"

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

    Protected Overrides Sub SecureExecute(parameter As Object)

        Dim motor = TryCast(SelectionManager.SelectedStagehand.BackingStagehand, Motor)
        If motor IsNot Nothing Then
            ' The window receives both the motor and the selection manager.
            Dim gvm As New LoadCellConfigWindow(motor, SelectionManager)
            gvm.Owner = My.Application.MainWindow
            ' Together with Owner, CenterOwner places the dialog over the main window; ShowDialog
            ' then blocks until it closes, so the log line is written afterwards.
            gvm.WindowStartupLocation = WindowStartupLocation.CenterOwner
            gvm.ShowDialog()
            ActivityLog.LogInfo("Load Cell Configuration Command", "Execute")
        End If
    End Sub
End Class
End Namespace
