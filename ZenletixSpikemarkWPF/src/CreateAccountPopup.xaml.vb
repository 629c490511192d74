' Hosts account creation. The constructor creates a CreateAccountVM, sets it as DataContext and
' subscribes to its AccountCreated event, so the popup closes itself once the view model reports
' success. The password text is copied into the view model by hand on every change.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Windows
Imports System.Windows.Controls
Imports Zenletix.SpikemarkWPF.ViewModels

''' <summary>
''' Interaction logic for CreateAccountPopup.xaml
''' </summary>
Partial Public Class CreateAccountPopup

    Public Property CreateAccountVM As CreateAccountVM

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        Me.CreateAccountVM = New CreateAccountVM
        Me.DataContext = CreateAccountVM
        AddHandler CreateAccountVM.AccountCreated, AddressOf OnAccountCreated

    End Sub

    Private Sub PasswordTxtBx_PasswordChanged(sender As Object, e As RoutedEventArgs)
        If Me.DataContext IsNot Nothing Then
            ' DirectCast throws if DataContext holds anything other than a CreateAccountVM.
            DirectCast(Me.DataContext, CreateAccountVM).CurrentPassword = DirectCast(sender, PasswordBox).Password
        End If
    End Sub

    Private Sub Close_OnClick(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    Private Sub OnAccountCreated(sender As Object, e As String)
        Me.Close()

    End Sub
End Class
