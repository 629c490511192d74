Imports System.Windows
Imports System.Windows.Controls
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Permissions

Namespace Authorization.CustomElements
''A Checkbox which adds Security Permissions to a Checkbox
''Simply, this checkbox uses dependency property PermissionName
''which should be configured on the XAML
''The control will then automatically change the property IsEnabled
''when permission change
''It is also possible to specify the Permission Instead of the name
Public Class SecurableCheckbox : Inherits CheckBox

    ''' <summary>
    ''' PermissionName and Permission share OnPermissionChanged, so a change to either re-runs the
    ''' full check.
    ''' </summary>
    Public Shared ReadOnly PermissionNameProperty As DependencyProperty = DependencyProperty.Register("PermissionName", GetType(String), GetType(SecurableCheckbox), New PropertyMetadata(String.Empty, AddressOf OnPermissionChanged))
    ''' <summary>
    ''' Default Nothing; a Permission object takes precedence over PermissionName.
    ''' </summary>
    Public Shared ReadOnly PermissionProperty As DependencyProperty = DependencyProperty.Register("Permission", GetType(Permission), GetType(SecurableCheckbox), New PropertyMetadata(Nothing, AddressOf OnPermissionChanged))


    Public Sub New()
        AddHandler AuthProvider.Instance.UserChanged, AddressOf OnUserChanged
        AddHandler Me.Loaded, AddressOf OnLoaded
        AddHandler Me.Unloaded, AddressOf OnUnloaded
    End Sub

    Private Sub OnLoaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        RemoveHandler AuthProvider.Instance.UserChanged, AddressOf OnUserChanged
        AddHandler AuthProvider.Instance.UserChanged, AddressOf OnUserChanged
        ' Re-evaluate in case the user changed while the checkbox was not loaded.
        If Permission IsNot Nothing OrElse Not String.IsNullOrEmpty(PermissionName) Then UpdateIsEnabled()
    End Sub

    Private Sub OnUnloaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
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
        Dim securableCheckbox = TryCast(d, SecurableCheckbox)
        If securableCheckbox IsNot Nothing Then securableCheckbox.UpdateIsEnabled()

    End Sub

    Private Sub UpdateIsEnabled()
        Dim val = False
        ' Permission is checked first; PermissionName is used only when Permission is Nothing.
        If Permission IsNot Nothing Then
            val = CheckUserAuthorization(Permission)
        ElseIf Not String.IsNullOrEmpty(PermissionName) Then
            val = CheckUserAuthorization(PermissionName)
        End If
        ' A local value; it overrides an IsEnabled set or bound in XAML.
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
    ''' Also runs when no permission is configured, which then disables the checkbox; such a
    ''' checkbox stays enabled only until the first user change.
    ''' </summary>
    Private Sub OnUserChanged(ByVal sender As Object, ByVal e As EventArgs)
        UpdateIsEnabled()

    End Sub


End Class
End Namespace
