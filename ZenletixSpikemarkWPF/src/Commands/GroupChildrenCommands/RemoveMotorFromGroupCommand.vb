' Takes a motor out of the group it belongs to. Given a Motor, it finds the owning group through
' the base class's GroupProvider, calls MoveMotorToShow on that group with the motor, and logs the
' execution. The work runs in SecureExecute, which carries an AuthorizationAspect attribute naming
' the permission.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports ZENLETIX.Logging


Namespace Commands.GroupChildrenCommands
    Public Class RemoveMotorFromGroupCommand
        Inherits BaseGroupChildrenCommand

        Private ReadOnly _groupProvider As IMotorGroupProvider
        Private ReadOnly _authorizationProvider As IAuthorizationProvider

        Public Sub New(ByVal groupProvider As IMotorGroupProvider, ByVal authorizationProvider As IAuthorizationProvider)
            MyBase.New(groupProvider, authorizationProvider)
        End Sub

        Private _Name As String = "Remove Motor From Group"


        ''' <summary>
        ''' Name returns "Remove Motor From Group", while ToString returns the shorter "Remove from
        ''' group".
        ''' </summary>
        Protected Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        <AuthorizationAspect(PermissionName:="Goable Editor")>
        Protected Overrides Sub SecureExecute(ByVal parameter As Object)
            ' TryCast yields Nothing for any parameter that is not a Motor. Such calls do nothing
            ' and write no log entry.
            Dim motorToRemove = TryCast(parameter, Motor)
            If (Not motorToRemove Is Nothing) Then
                Dim motorGroup As MotorGroup = GroupProvider.GetGroupMotorFromChildMotor(motorToRemove)
                motorGroup.MoveMotorToShow(motorToRemove)
                ActivityLog.LogInfo(Me, "Executed")
            End If

        End Sub

        Public Overrides Function ToString() As String
            Return "Remove from group"
        End Function


    End Class
End Namespace
