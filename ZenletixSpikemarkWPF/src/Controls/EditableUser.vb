' Hosts a user for editing: its DataContext is the UserDataVM, and the UserManagementVM stays
' available through a property.
Imports System.Windows.Controls
Imports Zenletix.SpikemarkWPF.ViewModels.Auth

Namespace Controls
Public Class EditableUser
    Inherits UserControl

    Public Property UserManager As UserManagementVM
    Public Property User As UserDataVM

    Public Sub New(ByVal user As UserDataVM, ByVal userManager As UserManagementVM)
        Me.User = user
        Me.UserManager = userManager

        Me.DataContext = user
    End Sub

End Class
End Namespace
