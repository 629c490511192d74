Imports System.Windows
Imports Zenletix.SpikemarkCore
Imports System.ComponentModel

''' <summary>
''' A decorator for controls that need to disable input
''' and possibly alter visuals based on the security level
''' of the current user.
''' </summary>
''' <typeparam name="T">A control that implements the <see cref="Zenletix.SpikemarkWPF.ISecurable">ISecurable</see> interface</typeparam>
''' <remarks>If you change PermissionNameProperty you
''' will break the binding between the decorator and the target element.
''' </remarks>
Public Class SecuringDecorator(Of T As {FrameworkElement, ISecurable})
    Private ReadOnly _element As T
    ''' <summary>
    ''' Shared per closed generic type, so each T gets its own property, registered with T as owner.
    ''' </summary>
    Public Shared Property PermissionNameProperty() As DependencyProperty
    Public Sub New(ByVal element As T)
        _element = element
        ' Registering the same name for the same owner twice throws, so only the first decorator
        ' for a T registers it.
        If PermissionNameProperty Is Nothing Then
            PermissionNameProperty = DependencyProperty.Register("PermissionName", GetType(String), GetType(T), New PropertyMetadata(String.Empty, AddressOf OnPermissionNameChanged))
        End If


        AddHandler AuthProvider.Instance.UserChanged, AddressOf OnUserChanged
    End Sub

    ''' <summary>
    ''' Usable only after a decorator for T has been constructed; before that PermissionNameProperty
    ''' is Nothing.
    ''' </summary>
    Public Property PermissionName() As String
        Get
            Return Convert.ToString(_element.GetValue(PermissionNameProperty))
        End Get
        Set(ByVal value As String)
            _element.SetValue(PermissionNameProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Update the value of the IsEnabled property every time the Permission Name changes.
    ''' </summary>
    Private Shared Sub OnPermissionNameChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        'Set the Value of the IsEnable property.
        Dim element = TryCast(d, T)
        If Not element Is Nothing Then
            ' The callback is Shared, so a decorator is built around the changed element to reach
            ' the instance members.
            Dim securingDecorator = New SecuringDecorator(Of T)(DirectCast(element, T))
            securingDecorator.UpdateIsEnabled()
            RemoveHandler AuthProvider.Instance.UserChanged, AddressOf securingDecorator.OnUserChanged
        End If
    End Sub


    Public Sub UpdateIsEnabled()
        Dim isEnabled As Boolean = Me.CheckUserAuthorization(PermissionName)
        ' Writes the element's own IsEnabled, not a property of the decorator.
        _element.IsEnabled = isEnabled
    End Sub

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


End Class
