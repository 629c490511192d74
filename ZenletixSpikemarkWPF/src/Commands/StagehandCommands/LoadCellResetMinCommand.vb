' Resets the minimum reading of the selected motor's load cell, behind the "Reset Load Cell Min"
' permission aspect; SecureCanExecute returns True for every parameter.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkWPF.ViewModels
Imports ZENLETIX.Logging

Namespace Commands.StagehandCommands
Public Class LoadCellResetMinCommand
    Inherits BaseMotorCommand
    Private _Name As String = "Reset Load Cell Min"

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

    <PermissionableMethodAspect(PermissionName:="Reset Load Cell Min")>
    Protected Overrides Sub SecureExecute(parameter As Object)
        ActivityLog.LogInfo("Load Cell Reset Min Command", "Execute")
        ' Double.MaxValue, the largest Double, is passed as the reset value; it is the opposite
        ' extreme to a minimum, mirrored by Double.MinValue in the peak reset.
        SelectedMotor.LoadCell.ResetMinLoad(Double.MaxValue)
    End Sub

End Class
End Namespace
