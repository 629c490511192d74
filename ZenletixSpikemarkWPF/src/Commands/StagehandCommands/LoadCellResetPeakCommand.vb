' Resets the peak reading of the selected motor's load cell, behind the "Reset Load Cell Peak"
' permission aspect; SecureCanExecute returns True for every parameter.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkWPF.ViewModels
Imports ZENLETIX.Logging

Namespace Commands.StagehandCommands
Public Class LoadCellResetPeakCommand
    Inherits BaseMotorCommand

    Private _Name As String = "Reset Load Cell Peak"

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

    <PermissionableMethodAspect(PermissionName:="Reset Load Cell Peak")>
    Protected Overrides Sub SecureExecute(parameter As Object)
        ActivityLog.LogInfo("Load Cell Reset Peak Command", "Execute")
        ' Double.MinValue is the most negative Double, about -1.8E308, not the smallest positive
        ' one, so it lies below any possible load reading.
        SelectedMotor.LoadCell.ResetPeakLoad(Double.MinValue)
    End Sub
End Class
End Namespace
