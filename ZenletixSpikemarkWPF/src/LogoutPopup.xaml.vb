Imports System.ComponentModel

''' <summary>
''' View of LogoutVM. The window closes itself once the view model reports IsLoggedIn as False.
''' </summary>
Public Class LogoutPopup

    Private ReadOnly _logout As ViewModels.LogoutVM

    Public Sub New()
        InitializeComponent()

        _logout = New ViewModels.LogoutVM()
        DataContext = _logout
        AddHandler _logout.PropertyChanged, AddressOf OnLogoutPropertyChanged
    End Sub

    Private Sub Close_OnClick(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub OnLogoutPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "IsLoggedIn" AndAlso Not _logout.IsLoggedIn Then
            Me.Close()
        End If
    End Sub

End Class
