' Login window bound to a LoginVM. The password is copied into the view model on every change, and
' the window closes itself once the view model reports IsLoggedIn as true.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports Zenletix.SpikemarkCore

Public Class LoginPopup
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Authentication = New ViewModels.LoginVM()
        DataContext = Authentication
        AddHandler Authentication.PropertyChanged, AddressOf OnAuthenticationPropertyChanged
        UserNameTxtBx.Focus()
    End Sub

    Protected Property Authentication As ViewModels.LoginVM

    Private Sub Close_OnClick(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub
    Private Sub OnAuthenticationPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Both conditions are evaluated. The window closes only for an IsLoggedIn change whose new
        ' value is true.
        If e.PropertyName = "IsLoggedIn" And Authentication.IsLoggedIn Then
            Me.Close()
        End If
    End Sub
    Private Sub PasswordBox_PasswordChanged(sender As Object, e As RoutedEventArgs)
        ' PasswordBox.Password is not a dependency property and cannot be bound, so the value is
        ' pushed by hand.
        Dim passwordbox = CType(sender, PasswordBox)
        Authentication.Password = passwordbox.Password
    End Sub

End Class
