Imports System.Windows
Imports System.Windows.Controls
Imports Zenletix.SpikemarkCore

Namespace Authorization.CustomElements
''' <summary>
''' Text box enabled only while the current user holds the permission named by PermissionName.
''' </summary>
Public Class SecurableTextBoxPermissionable : Inherits TextBox

    ''' <summary>
    ''' Assigning the default String.Empty, or the same name again, raises no change, so no check
    ''' runs.
    ''' </summary>
    Public Shared ReadOnly PermissionNameProperty As DependencyProperty = DependencyProperty.Register("PermissionName", GetType(String), GetType(SecurableTextBoxPermissionable), New PropertyMetadata(String.Empty, AddressOf OnPermissionNameChanged))

    Public Sub New()
        ' Dropped while unloaded and taken again on Loaded; every user change re-runs the check.
        AddHandler AuthProvider.Instance.UserChanged, AddressOf OnUserChanged
        AddHandler Loaded, AddressOf OnLoaded
        AddHandler Unloaded, AddressOf OnUnloaded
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
        Dim securableTextBox = TryCast(d, SecurableTextBoxPermissionable)
        If securableTextBox IsNot Nothing Then securableTextBox.UpdateIsEnabled()

    End Sub

    Private Sub UpdateIsEnabled()
        Dim val = CheckUserAuthorization(PermissionName)
        ' A local value, so it overrides an IsEnabled set or bound in XAML.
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

    Private Sub OnUserChanged(ByVal sender As Object, ByVal e As EventArgs)
        UpdateIsEnabled()
    End Sub

    Private Sub OnLoaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        RemoveHandler AuthProvider.Instance.UserChanged, AddressOf OnUserChanged
        AddHandler AuthProvider.Instance.UserChanged, AddressOf OnUserChanged
        ' Re-evaluate in case the user changed while the text box was not loaded.
        If Not String.IsNullOrEmpty(PermissionName) Then UpdateIsEnabled()
    End Sub

    Private Sub OnUnloaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        RemoveHandler AuthProvider.Instance.UserChanged, AddressOf OnUserChanged
    End Sub

End Class
End Namespace
