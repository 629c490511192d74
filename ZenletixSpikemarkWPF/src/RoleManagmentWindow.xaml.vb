Imports System.ComponentModel
Imports Zenletix.SpikemarkWPF.ViewModels.Auth.Roles

''' <summary>
''' View of RoleManagementVM.
''' </summary>
Partial Public Class RoleManagmentWindow

    Public Sub New()
        InitializeComponent()

        ' The editor is handed over before the view model is made, because RoleManagementVM selects
        ' a role in its constructor and that sets the editor's DataContext.
        EditableRoleVM.RoleEditor = Me.RoleEditor
        Me.DataContext = New RoleManagementVM()
    End Sub

    ''' <summary>
    ''' Every close saves the roles, as the user management window does for the users.
    ''' </summary>
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As CancelEventArgs)
        Dim viewModel = TryCast(Me.DataContext, RoleManagementVM)
        If viewModel IsNot Nothing Then
            viewModel.SaveToSource()
        End If
    End Sub

End Class
