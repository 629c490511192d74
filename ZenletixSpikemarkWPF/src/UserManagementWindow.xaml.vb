Imports System.ComponentModel
Imports Zenletix.SpikemarkWPF.ViewModels.Auth
Imports Zenletix.SpikemarkWPF.Controls.UserManagement

Partial Public Class UserManagementWindow
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        EditableUserVM.UserEditor = Me.UserEditor
        ' EditableUserVM.UserEditor is assigned before the view model is created.
        Me.DataContext = New UserManagementVM()
    End Sub

    ''' <summary>
    ''' Save changes made in the user management window.
    ''' </summary>
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As CancelEventArgs)
        ' Every close saves, because nothing here cancels or checks e. If DataContext is no
        ' longer a UserManagementVM, nothing is saved.
        Dim viewModel = TryCast(Me.DataContext, UserManagementVM)
        If viewModel IsNot Nothing Then
            viewModel.SaveToSource()
        End If
    End Sub
End Class
