' Moves selected motors between groups and the show, or creates a new group for them. Each motor
' already in a group is moved back to the show. Otherwise, if a target group is given, the motor
' joins that group. Only when no target group was supplied and no motor had a parent group does it
' open a modal dialog. It then creates a group with the entered name and lock setting and adds
' every listed motor, plus the Sender if one is set.
Imports PostSharp.Aspects
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkWPF.EditorControls.Stagehands

Namespace Commands.StagehandCommands


Public Class AddOrCreateGroupCommand
    Inherits SecuredCommand

    Private _Name As String = "Create Group"

    Protected Overrides ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
        Return True
    End Function

    <AuthorizationAspect(PermissionName:="Axis Editor")>
    Protected Overrides Sub SecureExecute(param As Object)
        Dim CreateParams = TryCast(param, AddOrCreateGroupCommandParameter)
        If CreateParams Is Nothing Then Return
        ' groupHandled records whether any motor left an existing group. That alone suppresses the
        ' create-group dialog, even if other motors in the list had no parent group.
        Dim groupHandled As Boolean = False
        For Each mot As ViewModels.Stagehands.MotorVM In CreateParams.Motors
            If mot.ParentGroupVm IsNot Nothing Then
                mot.ParentGroupVm.BackingMotorGroup.MoveMotorToShow(mot.BackingMotor)
                groupHandled = True
            ElseIf CreateParams.Group IsNot Nothing Then
                CreateParams.Group.BackingMotorGroup.AddMotorFromShowToGroup(mot.BackingMotor)
            End If
        Next

        'if no selected group, popup create group dialog
        If CreateParams.Group Is Nothing And groupHandled = False Then
            'create the show dialog
            Dim createGroupDiag = New CreateMotorGroupDialog
            createGroupDiag.Owner = Windows.Application.Current.MainWindow
            createGroupDiag.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner

            createGroupDiag.ShowDialog()
            ' DialogResult is a nullable Boolean, so Cancel or closing the window (False or
            ' Nothing) leaves everything unchanged.
            If createGroupDiag.DialogResult = True Then
                'add a new group
                Dim name As String = createGroupDiag.NewGroupName_txt.Text
                Dim IsLocked = CBool(createGroupDiag.IsLocekd_rdb.IsChecked)

                Dim newGroup As MotorGroup = Show.Instance.Stagehands.AddNewMotorGroup(IsLocked)
                newGroup.Name = name
                'add the motor into it
                For Each mot As ViewModels.Stagehands.MotorVM In CreateParams.Motors
                    newGroup.AddMotorFromShowToGroup(mot.BackingMotor)
                Next
                If CreateParams.Sender Is Nothing = False Then
                    newGroup.AddMotorFromShowToGroup(CreateParams.Sender.BackingMotor)
                End If
            End If

        End If
    End Sub
End Class

End Namespace
