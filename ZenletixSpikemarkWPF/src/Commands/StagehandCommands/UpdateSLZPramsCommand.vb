' Sends a motor's speed limited zone settings to the hardware as one request. SecureCanExecute
' allows this only for a Motor parameter that is not running. SecureExecute converts the forward
' and reverse SLZ positions and speeds to motor units, issues the comma-separated request
' immediately, then logs. AcceptStagehandSLZParamsCommand creates this command after copying the
' stagehand values.
Imports PostSharp.Aspects
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports ZENLETIX.Logging

Namespace Commands.StagehandCommands


Public Class UpdateSLZPramsCommand
    Inherits SecuredCommand

    Private _Name As String = "Update SLZ Params"

    Protected Overrides ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
        Dim mtr = TryCast(parameter, Motor)
        If mtr Is Nothing Then Return False

        Return mtr.IsRunning = False
    End Function

    <AuthorizationAspect(PermissionName:="Configure SLZ Params")>
    Protected Overrides Sub SecureExecute(parameter As Object)
        Dim mot = TryCast(parameter, Motor)
        If mot Is Nothing = False Then

            Dim u_pos As Integer = mot.Position.ConvertPositionToMotorUnits(mot.Speed.ForwardSLZPosition)
            Dim u_fwdSpeed As Integer = mot.Speed.ConvertSpeedToMotorUnits(mot.Speed.ForwardSLZSpeed)
            Dim u_revPos As Integer = mot.Position.ConvertPositionToMotorUnits(mot.Speed.ReverseSLZPosition)
            ' The reverse speed comes from RawReverseSLZSpeed, not ReverseSLZSpeed.
            Dim u_rawrevSpeed As Integer = mot.Speed.ConvertSpeedToMotorUnits(mot.Speed.RawReverseSLZSpeed)

            ' Fields in order: the opcode, a literal 1, the forward position, the forward speed,
            ' the reverse position and the raw reverse speed.
            Dim request As String = String.Format("{0},1,{1},{2},{3},{4}", MotorOpcodes.SET_SPEED_LIMITED_ZONE_PARAMS, u_pos, u_fwdSpeed, u_revPos, u_rawrevSpeed)
            mot.Connection.IssueRequestNow(request)

            ActivityLog.LogInfo("Update SLZ Params", "Executed command")
        End If
    End Sub

End Class
End Namespace
