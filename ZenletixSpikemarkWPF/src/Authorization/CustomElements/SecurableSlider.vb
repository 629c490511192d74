' Provides a slider that is enabled only when the auth provider authorizes the permission name set
' on it. The name's change callback, each provider user change and each Loaded after an Unloaded
' re-run one check that writes IsEnabled. A flag tracks whether the UserChanged handler is
' attached, so the subscription is added or removed only when its state changes.
Imports System.Windows
Imports System.Windows.Controls
Imports Zenletix.SpikemarkCore

Namespace Authorization.CustomElements
Public Class SecurableSlider : Inherits Slider

    Public Shared ReadOnly PermissionNameProperty As DependencyProperty = DependencyProperty.Register("PermissionName", GetType(String), GetType(SecurableSlider), New PropertyMetadata(String.Empty, AddressOf OnPermissionNameChanged))

    ''' <summary>
    ''' True while OnUserChanged is attached. The constructor sets it, so the first Loaded returns
    ''' at once.
    ''' </summary>
    Private _isSubscribed As Boolean

    Public Sub New()
        AddHandler AuthProvider.Instance.UserChanged, AddressOf OnUserChanged
        _isSubscribed = True
        AddHandler Me.Loaded, AddressOf OnSliderLoaded
        AddHandler Me.Unloaded, AddressOf OnSliderUnloaded
    End Sub

    Private Sub OnSliderLoaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Returning here skips both the re-subscription and the check when the handler is still
        ' attached.
        If _isSubscribed Then Return
        AddHandler AuthProvider.Instance.UserChanged, AddressOf OnUserChanged
        _isSubscribed = True
        ' Runs even for an empty name, so re-loading an unconfigured slider asks the provider
        ' about an empty name.
        UpdateIsEnabled()
    End Sub

    Private Sub OnSliderUnloaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Prevents a second removal and keeps the flag in step with the real subscription.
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
            ' Reads the dependency property value, so values set by bindings and styles are seen
            ' here.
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
        Dim securableSlider = TryCast(d, SecurableSlider)
        ' d is the slider whose name changed.
        If securableSlider IsNot Nothing Then securableSlider.UpdateIsEnabled()

    End Sub

    ''' <summary>
    ''' No precondition on the name; the provider's answer alone decides IsEnabled.
    ''' </summary>
    Private Sub UpdateIsEnabled()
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
    ''' Runs on each provider user change while subscribed.
    ''' </summary>
    Private Sub OnUserChanged(ByVal sender As Object, ByVal e As EventArgs)
        UpdateIsEnabled()
    End Sub

End Class
End Namespace
