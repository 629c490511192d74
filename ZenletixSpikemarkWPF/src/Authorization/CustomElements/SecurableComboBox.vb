' Provides a combo box that is enabled only when the auth provider authorizes the current user, by
' a Permission object or by a permission name, both set as dependency properties. A change to
' either property, a UserChanged event from the provider and each Loaded event all recompute
' IsEnabled through one method. The Permission object wins over the name. The UserChanged
' subscription is taken in the constructor, dropped on Unloaded and taken again on Loaded, so an
' unloaded control stops reacting to user changes.
Imports System.Windows
Imports System.Windows.Controls
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Permissions

Namespace Authorization.CustomElements
Public Class SecurableComboBox : Inherits ComboBox

    ''' <summary>
    ''' The empty-string default means no name is set; with Permission also unset, UpdateIsEnabled
    ''' disables the control.
    ''' </summary>
    Public Shared ReadOnly PermissionNameProperty As DependencyProperty = DependencyProperty.Register("PermissionName", GetType(String), GetType(SecurableComboBox), New PropertyMetadata(String.Empty, AddressOf OnPermissionChanged))
    Public Shared ReadOnly PermissionProperty As DependencyProperty = DependencyProperty.Register("Permission", GetType(Permission), GetType(SecurableComboBox), New PropertyMetadata(Nothing, AddressOf OnPermissionChanged))


    Public Sub New()
        ' Subscribing at construction lets the control react to user changes before its first
        ' Loaded.
        AddHandler AuthProvider.Instance.UserChanged, AddressOf OnUserChanged
        AddHandler Loaded, AddressOf OnLoadedSubscribe
        AddHandler Unloaded, AddressOf OnUnloadedUnsubscribe
    End Sub

    Private Sub OnLoadedSubscribe(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Removing first keeps the handler from being attached twice, because the constructor has
        ' already subscribed and Loaded can fire again after each Unloaded; removing a handler
        ' that is not attached does nothing.
        RemoveHandler AuthProvider.Instance.UserChanged, AddressOf OnUserChanged
        AddHandler AuthProvider.Instance.UserChanged, AddressOf OnUserChanged
        ' Re-evaluate in case the user changed while the combo box was not loaded.
        If Permission IsNot Nothing OrElse Not String.IsNullOrEmpty(PermissionName) Then UpdateIsEnabled()
    End Sub

    Private Sub OnUnloadedUnsubscribe(ByVal sender As Object, ByVal e As RoutedEventArgs)
        RemoveHandler AuthProvider.Instance.UserChanged, AddressOf OnUserChanged
    End Sub


#Region "Dependency *****************************************************************"

    ''' <summary>
    ''' Get or set the token by which this securable element
    ''' is identified.
    ''' </summary>
    ''' <value></value>
    Public Property PermissionName() As String
        Get
            ' Reads the dependency property value, so values set by bindings and styles are seen
            ' here.
            Return MyBase.GetValue(PermissionNameProperty).ToString()
        End Get
        Set(value As String)
            MyBase.SetValue(PermissionNameProperty, value)
        End Set
    End Property

    Public Property Permission() As Permission
        Get
            Return DirectCast(MyBase.GetValue(PermissionProperty), Permission)
        End Get
        Set(value As Permission)
            MyBase.SetValue(PermissionProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Update the value of the IsEnabled property every time the Permission Name changes.
    ''' </summary>
    Private Shared Sub OnPermissionChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

        'Set the Value of the IsEnable property.
        Dim securableComboBox = TryCast(d, SecurableComboBox)
        ' This shared callback is registered for both properties; d is the instance whose value
        ' changed.
        If securableComboBox IsNot Nothing Then securableComboBox.UpdateIsEnabled()

    End Sub

    ''' <summary>
    ''' Permission is checked first and the name only when Permission is Nothing. With neither set,
    ''' val stays False, so an unconfigured combo box ends up disabled.
    ''' </summary>
    Private Sub UpdateIsEnabled()
        Dim val = False
        If Permission IsNot Nothing Then
            val = CheckUserAuthorization(Permission)
        ElseIf Not String.IsNullOrEmpty(PermissionName) Then
            val = CheckUserAuthorization(PermissionName)
        End If
        ' Any value set on IsEnabled elsewhere is replaced on each check.
        Me.IsEnabled = val
    End Sub

#End Region
    ''' <summary>
    ''' Receives the authorization check from the parent control
    ''' </summary>
    ''' <param name="permissionName"></param>
    ''' <returns></returns>
    Private Function CheckUserAuthorization(ByVal permissionName As String) As Boolean
        Return AuthProvider.Instance.IsAuthorized(permissionName)
    End Function
    Private Function CheckUserAuthorization(ByVal permission As Permission) As Boolean
        Return AuthProvider.Instance.IsAuthorized(permission)
    End Function

    ''' <summary>
    ''' Runs on each provider user change while subscribed.
    ''' </summary>
    Private Sub OnUserChanged(ByVal sender As Object, ByVal e As EventArgs)
        UpdateIsEnabled()
    End Sub
End Class
End Namespace
