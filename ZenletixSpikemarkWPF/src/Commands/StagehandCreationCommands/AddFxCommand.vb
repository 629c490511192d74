' Adds a new FX stagehand to the shared StagehandCollection. It is always enabled by the base
' creation command, needs the "Axis Editor" permission, and logs before delegating to AddNewFx.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports ZENLETIX.Logging

Namespace Commands.StagehandCreationCommands
Public Class AddFxCommand
    Inherits BaseStagehandCreationCommand

    Public Sub New(stagehandSource As StagehandCollection)
        MyBase.New(stagehandSource)
    End Sub

    Private _Name As String = "Add FX"
    Protected Overrides ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    <AuthorizationAspect(PermissionName:="Axis Editor")>
    Protected Overrides Sub SecureExecute(parameter As Object)
        ' Logged before the add, so the entry is written even if AddNewFx throws.
        ActivityLog.LogInfo(Me, "Executed")
        _stagehandSource.AddNewFx()
    End Sub

    Public Overrides Function ToString() As String
        Return "Add Stagehand FX Command"
    End Function
End Class
End Namespace
