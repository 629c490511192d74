' Asks the selected motor's drive to run its detection again, behind the "Redetect Drive"
' permission aspect; SecureCanExecute returns True for every parameter.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkWPF.ViewModels
Imports ZENLETIX.Logging

Namespace Commands.StagehandCommands
Public Class RedetectDriveCommand
    Inherits BaseMotorCommand
    Private _Name As String = "Redetect Drive"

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

    <PermissionableMethodAspect(PermissionName:="Redetect Drive")>
    Protected Overrides Sub SecureExecute(parameter As Object)
        ActivityLog.LogInfo(Me, "Re-detecting Drive")
        SelectedMotor.Drive.DetectDrive()
    End Sub

    ''' <summary>
    ''' Returns a readable description that differs from the command's Name, "Redetect Drive".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "Re-detect Drive Command"
    End Function

End Class
End Namespace
