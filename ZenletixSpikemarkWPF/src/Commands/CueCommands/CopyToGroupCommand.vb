' Copies a motor movement onto the children of the group movement that executes it, through
' SetChildrenMovements.
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects

Namespace Commands.CueCommands
Public Class CopyToGroupCommand
    Inherits SecuredCommand

    Dim _Name As String = "Copy To Group"
    Protected Overrides ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property

    Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
        ' The null-conditional yields Nothing for a parameter that is not a MotorMovement. TypeOf
        ' Nothing Is evaluates to False, so the command is disabled in that case.
        Return TypeOf TryCast(parameter, MotorMovement)?.Executor Is Movements.GroupMovement
    End Function

    <AuthorizationAspect(PermissionName:="Goable Editor")>
    Protected Overrides Sub SecureExecute(param As Object)
        Dim mov As MotorMovement = TryCast(param, MotorMovement)
        ' Both casts are checked again here, so a parameter that fails either cast does nothing.
        If mov IsNot Nothing Then
            Dim group As Movements.GroupMovement = TryCast(mov.Executor, Movements.GroupMovement)
            If group IsNot Nothing Then
                group.SetChildrenMovements(mov)
            End If
        End If

    End Sub

End Class
End Namespace
