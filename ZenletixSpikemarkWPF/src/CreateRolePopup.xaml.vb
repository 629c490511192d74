' Binds this window to a CreateRoleVM and hands the view model the window.
Imports System.Windows
Imports Zenletix.SpikemarkWPF.ViewModels.Auth.Roles

Public Class CreateRolePopup
    Sub New(vm As CreateRoleVM)
        InitializeComponent()
        vm.CreateRoleWindow = Me
        Me.DataContext = vm
    End Sub
End Class
