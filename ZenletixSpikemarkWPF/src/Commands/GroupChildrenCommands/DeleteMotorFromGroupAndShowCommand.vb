' Permanently deletes a grouped motor after an OK/Cancel confirmation. It also removes the group
' from the show when that motor was the group's last member.
Imports Zenletix.SpikemarkCore
Imports ZENLETIX.Logging
Imports System.Windows

Namespace Commands.GroupChildrenCommands
Public Class DeleteMotorFromGroupAndShowCommand
    Inherits BaseGroupChildrenCommand

    Public Sub New(ByVal groupProvider As SpikemarkCore.IMotorGroupProvider, ByVal authorizationProvider As SpikemarkCore.IAuthorizationProvider)
        MyBase.New(groupProvider, authorizationProvider)
    End Sub

    Private _Name As String = "Permanently Delete Motor"
    Protected Overrides ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

#Region "Execute"

    <SpikemarkCore.Auth.Aspects.AuthorizationAspect(PermissionName:="Axis Editor")>
    Protected Overrides Sub SecureExecute(parameter As Object)
        Dim motor As Motor = TryCast(parameter, Motor)
        If motor Is Nothing Then
            Exit Sub
        End If

        ' Relies on the base CanExecute check having already found a group for this motor.
        Dim theGroup As MotorGroup = Me.GroupProvider.GetGroupMotorFromChildMotor(motor)

        Dim msg As String = ""
        ' Counted before removal, so a group with one motor (Count = 1) is empty after
        ' SafelyRemoveMotor, and both the message and the later step treat the group as deleted.
        Dim willDeleteGroup As Boolean = (theGroup.Motors.Count = 1)
        If willDeleteGroup Then
            msg = String.Format("You are about to delete {0} and {1} from your show. This can not be undone. Do you want to continue?", motor.Name, theGroup.Name)
        Else
            msg = String.Format("You are about to delete {0} from your show. This can not be undone. Do you want to continue?", motor.Name)
        End If

        Dim result = MessageBox.Show(msg, "Spikemark", MessageBoxButton.OKCancel, MessageBoxImage.Exclamation)
        ' Cancel, or closing the box, leaves the group and show unchanged and logs nothing.
        If result = MessageBoxResult.OK Then
            ActivityLog.LogInfo(Me, "Executed")
            ' Clears the group's DuplicatedMotor reference before the motor is removed.
            theGroup.DuplicatedMotor = Nothing
            theGroup.SafelyRemoveMotor(motor)
            If willDeleteGroup Then
                ' Removes the group from the global show instance rather than through the injected
                ' group provider.
                SpikemarkCore.Show.Instance.Stagehands.Remove(theGroup)
            End If
        End If
    End Sub
#End Region

    Public Overrides Function ToString() As String
        Return "Delete from group and world"
    End Function

End Class
End Namespace
