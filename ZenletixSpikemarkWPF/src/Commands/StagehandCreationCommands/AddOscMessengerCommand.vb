' Adds a new OSC messenger stagehand to the shared StagehandCollection. It is always enabled by
' the base creation command, needs the "Axis Editor" permission, and logs before delegating to
' AddNewOSCStagehand.
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports ZENLETIX.Logging

Namespace Commands.StagehandCreationCommands
Public Class AddOscMessengerCommand
    Inherits BaseStagehandCreationCommand

    Public Sub New(stagehandSource As SpikemarkCore.StagehandCollection)
        MyBase.New(stagehandSource)
    End Sub

    Private _Name As String = "Add OSC Messenger"
    Protected Overrides ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    <AuthorizationAspect(PermissionName:="Axis Editor")>
    Protected Overrides Sub SecureExecute(parameter As Object)
        ' Logged before the add, so the entry is written even if AddNewOSCStagehand throws.
        ActivityLog.LogInfo(Me, "Executed")
        _stagehandSource.AddNewOSCStagehand()
    End Sub

    Public Overrides Function ToString() As String
        Return "Add OSC Messenger Command"
    End Function
End Class
End Namespace
