Imports Zenletix.SpikemarkWPF.ViewModels.Auth

''' <summary>
''' Asks a user who must reset the password for a new one, through ResetPasswordVM. The window
''' closes once the new password is stored; PasswordResetSuccessful then reads True.
''' </summary>
Partial Public Class ResetPasswordWindow

    Private ReadOnly _viewModel As ResetPasswordVM

    Public Sub New(user As UserDataVM)
        InitializeComponent()

        _viewModel = New ResetPasswordVM(user)
        AddHandler _viewModel.PasswordResetCompleted, AddressOf OnPasswordResetCompleted
        DataContext = _viewModel
    End Sub

    Public ReadOnly Property PasswordResetSuccessful As Boolean

    Private Sub OnPasswordResetCompleted(sender As Object, e As EventArgs)
        _PasswordResetSuccessful = True
        Me.Close()
    End Sub

End Class
