' Provides a menu item that is enabled only when the auth provider authorizes the permission name
' set on it. Setting the name and each user change reapply the check. A flag records whether the
' UserChanged handler is attached, so Loaded and Unloaded add or remove it only when that state
' actually changes.
Imports System.Windows
Imports System.Windows.Controls
Imports Zenletix.SpikemarkCore

Namespace Authorization.CustomElements
    Public Class SecurableMenuItem : Inherits MenuItem

    Public Shared ReadOnly PermissionNameProperty As DependencyProperty = DependencyProperty.Register("PermissionName", GetType(String), GetType(SecurableMenuItem), New PropertyMetadata(String.Empty, AddressOf OnPermissionNameChanged))

    ''' <summary>
    ''' True while OnUserChanged is attached. It is set in the constructor, so the first Loaded
    ''' returns early and runs no check.
    ''' </summary>
    Private _userChangedHooked As Boolean

    Public Sub New()
        AddHandler AuthProvider.Instance.UserChanged, AddressOf OnUserChanged
        _userChangedHooked = True
        AddHandler Loaded, AddressOf OnLoadedHook
        AddHandler Unloaded, AddressOf OnUnloadedHook
    End Sub

    Private Sub OnLoadedHook(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If _userChangedHooked Then Return
        AddHandler AuthProvider.Instance.UserChanged, AddressOf OnUserChanged
        _userChangedHooked = True
        ' Re-checks after re-subscribing, since a user change made while the item was unloaded was
        ' missed; skipped when the name is empty.
        If Not String.IsNullOrEmpty(PermissionName) Then UpdateIsEnabled()
    End Sub

    Private Sub OnUnloadedHook(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The guard keeps a repeated Unloaded from removing the handler twice and leaves the flag
        ' matching the real subscription.
        If Not _userChangedHooked Then Return
        RemoveHandler AuthProvider.Instance.UserChanged, AddressOf OnUserChanged
        _userChangedHooked = False
    End Sub

#Region "Dependency *******************************************"
    Public Property PermissionName() As String
        Get
            Return MyBase.GetValue(PermissionNameProperty).ToString()
        End Get
        Set(value As String)
            MyBase.SetValue(PermissionNameProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Update the value of the IsEnabled property every time the Permission Name changes.
    ''' </summary>
    Private Shared Sub OnPermissionNameChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

        'Set the Value of the IsEnable property.
        Dim securableMenuItem = TryCast(d, SecurableMenuItem)
        If securableMenuItem IsNot Nothing Then securableMenuItem.UpdateIsEnabled()

    End Sub

    ''' <summary>
    ''' The name goes to the provider as it is, including an empty string, so the result for an
    ''' unset name is whatever the provider returns for it.
    ''' </summary>
    Private Sub UpdateIsEnabled()
        Dim val = CheckUserAuthorization(PermissionName)
        Me.IsEnabled = val
    End Sub

#End Region

    Private Function CheckUserAuthorization(ByVal permissionName As String) As Boolean
        Return AuthProvider.Instance.IsAuthorized(permissionName)
    End Function

    ''' <summary>
    ''' Runs on each provider user change while the flag is True.
    ''' </summary>
    Private Sub OnUserChanged(ByVal sender As Object, ByVal e As EventArgs)
        UpdateIsEnabled()
    End Sub

End Class
End Namespace
