Imports System.Windows
Imports System.Windows.Controls
Imports Zenletix.SpikemarkCore

Namespace Authorization.CustomElements
''' <summary>
''' List box enabled only while the current user holds the permission named by PermissionName.
''' </summary>
Public Class SecurableListbox : Inherits ListBox

    ''' <summary>
    ''' Default String.Empty: the callback does not run until a different name is assigned, so
    ''' IsEnabled keeps its default until then or until the user changes.
    ''' </summary>
    Public Shared ReadOnly PermissionNameProperty As DependencyProperty = DependencyProperty.Register("PermissionName", GetType(String), GetType(SecurableListbox), New PropertyMetadata(String.Empty, AddressOf OnPermissionNameChanged))

    Private _isSubscribed As Boolean

    Public Sub New()
        AddHandler AuthProvider.Instance.UserChanged, AddressOf OnUserChanged
        _isSubscribed = True
        AddHandler Loaded, AddressOf OnLoaded
        AddHandler Unloaded, AddressOf OnUnloaded
    End Sub

    Private Sub OnLoaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If _isSubscribed Then Return
        AddHandler AuthProvider.Instance.UserChanged, AddressOf OnUserChanged
        _isSubscribed = True
        UpdateIsEnabled()
    End Sub

    Private Sub OnUnloaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If Not _isSubscribed Then Return
        RemoveHandler AuthProvider.Instance.UserChanged, AddressOf OnUserChanged
        _isSubscribed = False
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

    ''' <summary>
    ''' Update the value of the IsEnabled property every time the Permission Name changes.
    ''' </summary>
    Private Shared Sub OnPermissionNameChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        'Set the Value of the IsEnable property.
        Dim securableListbox = TryCast(d, SecurableListbox)
        If securableListbox IsNot Nothing Then securableListbox.UpdateIsEnabled()

    End Sub

    Private Sub UpdateIsEnabled()
        ' Unlike SecurableComboBox, an empty name is passed straight to AuthProvider rather than
        ' treated as unset.
        Dim val = CheckUserAuthorization(PermissionName)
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

    ''' <summary>
    ''' Re-evaluates with the current PermissionName for the new user.
    ''' </summary>
    Private Sub OnUserChanged(ByVal sender As Object, ByVal e As EventArgs)
        UpdateIsEnabled()
    End Sub


End Class
End Namespace
