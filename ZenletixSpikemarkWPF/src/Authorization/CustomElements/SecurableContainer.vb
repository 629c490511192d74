Imports System.Windows
Imports System.Windows.Controls
Imports Zenletix.SpikemarkCore

Namespace Authorization.CustomElements
''' <summary>
''' If disabled, it disables all the child controls
''' </summary>
''' <remarks></remarks>
Public Class SecurableContainer : Inherits ContentControl

    ''' <summary>
    ''' Default String.Empty: the callback first runs when a different name is assigned.
    ''' </summary>
    Public Shared ReadOnly PermissionNameProperty As DependencyProperty = DependencyProperty.Register("PermissionName", GetType(String), _
    GetType(SecurableContainer), New PropertyMetadata(String.Empty, AddressOf OnPermissionNameChanged))


    Public Sub New()
        AddHandler AuthProvider.Instance.UserChanged, AddressOf OnUserChanged
        AddHandler Me.Loaded, AddressOf OnLoaded
        AddHandler Me.Unloaded, AddressOf OnUnloaded
    End Sub

    Private Sub OnLoaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        RemoveHandler AuthProvider.Instance.UserChanged, AddressOf OnUserChanged
        AddHandler AuthProvider.Instance.UserChanged, AddressOf OnUserChanged
        ' Re-evaluate in case the user changed while the container was not loaded.
        If Not String.IsNullOrEmpty(PermissionName) Then UpdateIsEnabled()
    End Sub

    Private Sub OnUnloaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        RemoveHandler AuthProvider.Instance.UserChanged, AddressOf OnUserChanged
    End Sub

    Public Property PermissionName() As String
        Get
            Return MyBase.GetValue(PermissionNameProperty).ToString()
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(PermissionNameProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Update the value of the IsEnabled property every time the Permission Name changes.
    ''' </summary>
    Private Shared Sub OnPermissionNameChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        'Set the Value of the IsEnable property.
        Dim securableContainer = TryCast(d, SecurableContainer)

        If Not securableContainer Is Nothing Then
            securableContainer.UpdateIsEnabled()
        End If
    End Sub


    Private Sub UpdateIsEnabled()
        Dim isEnabled As Boolean = Me.CheckUserAuthorization(PermissionName)
        ' IsEnabled is inherited in WPF, so every child is disabled with the container regardless
        ' of its own setting.
        Me.IsEnabled = isEnabled
    End Sub

    ''' <summary>
    ''' Receives the authorization check from the parent control
    ''' </summary>
    ''' <param name="permissionName"></param>
    ''' <returns></returns>
    Private Function CheckUserAuthorization(ByVal permissionName As String) As Boolean
        Return AuthProvider.Instance.IsAuthorized(permissionName)
    End Function

    ''' <summary>
    ''' Re-evaluates for the new user, even when PermissionName was never set.
    ''' </summary>
    Private Sub OnUserChanged(ByVal sender As Object, ByVal e As EventArgs)
        UpdateIsEnabled()
    End Sub
End Class
End Namespace
