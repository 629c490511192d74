' Copies each PasswordBox's text into the ResetPasswordVM's NewPassword or ConfirmPassword on
' every change, because PasswordBox.Password cannot be data-bound.
Imports System.Windows.Controls
Imports Zenletix.SpikemarkWPF.ViewModels.Auth

Namespace Controls.UserManagement
Public Class ResetPasswordControl

    Private Sub PasswordTxtBx_PasswordChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' A Nothing DataContext skips the copy, and a DataContext of any other type throws
        ' InvalidCastException.
        If Me.DataContext IsNot Nothing Then
            CType(Me.DataContext, ResetPasswordVM).NewPassword = CType(sender, PasswordBox).Password()
        End If
    End Sub

    Private Sub ConfirmPasswordTxtBx_PasswordChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If Me.DataContext IsNot Nothing Then
            CType(Me.DataContext, ResetPasswordVM).ConfirmPassword = CType(sender, PasswordBox).Password()
        End If
    End Sub


End Class
End Namespace
