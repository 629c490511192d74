' Adds a new motor to the shared StagehandCollection. It is always enabled by the base creation
' command, needs the "Axis Editor" permission, and logs before calling AddNewMotor with no
' arguments.
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports ZENLETIX.Logging

Namespace Commands.StagehandCreationCommands
Public Class AddMotorCommand
    Inherits BaseStagehandCreationCommand

    Public Sub New(stagehandSource As SpikemarkCore.StagehandCollection)
        MyBase.New(stagehandSource)
    End Sub

    Private _Name As String = "Add Motor"
    Protected Overrides ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    <AuthorizationAspect(PermissionName:="Axis Editor")>
    Protected Overrides Sub SecureExecute(parameter As Object)
        ' Logged before the add, so the entry is written even if AddNewMotor throws.
        ActivityLog.LogInfo(Me, "Executed")
        _stagehandSource.AddNewMotor()
    End Sub

    Public Overrides Function ToString() As String
        Return "Add Motor Command"
    End Function
End Class
End Namespace
