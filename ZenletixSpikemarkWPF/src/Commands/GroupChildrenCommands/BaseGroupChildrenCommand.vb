' Acts as the base for commands that act on a motor belonging to a motor group. It keeps the group
' and authorization providers for subclasses, and enables the command only for such motors outside
' run-only mode.
Imports Zenletix.SpikemarkCore

Namespace Commands.GroupChildrenCommands
Public MustInherit Class BaseGroupChildrenCommand
    Inherits SecuredCommand

    Public ReadOnly GroupProvider As SpikemarkCore.IMotorGroupProvider
    Public ReadOnly AuthorizationProvider As SpikemarkCore.IAuthorizationProvider

#Region "Constructor"
    Public Sub New(ByVal groupProvider As SpikemarkCore.IMotorGroupProvider, ByVal authorizationProvider As SpikemarkCore.IAuthorizationProvider)
        MyBase.New()
        Me.GroupProvider = groupProvider
        Me.AuthorizationProvider = authorizationProvider
    End Sub
#End Region

    Protected Overrides Function SecureCanExecute(ByVal parameter As Object) As Boolean
        Return IsGroupChildMotor(parameter)
    End Function

#Region "CanExecute"
    ''' <summary>
    ''' Returns False in run-only mode, for a null or non-Motor parameter, or when the group
    ''' provider finds no group containing the motor. It returns True only for a motor that belongs
    ''' to a group.
    ''' </summary>
    Private Function IsGroupChildMotor(ByVal parameter As Object) As Boolean

        If Me.AuthorizationProvider.RunOnlyMode Then

            Return False
        End If

        If parameter Is Nothing Then
            Return False
        End If

        Dim motor As Motor = TryCast(parameter, Motor)
        If motor Is Nothing Then
            Return False

        Else

            If Me.GroupProvider.GetGroupMotorFromChildMotor(motor) Is Nothing Then
                Return False
            Else
                Return True
            End If
        End If
    End Function
#End Region

End Class
End Namespace
