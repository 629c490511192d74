' Provides a text box whose IsEnabled is bound to the box itself through
' SecuredFrameworkElementToIsAuthorizedConverter, with Text as the converter parameter. The
' converter follows the Text binding to the data property and reports whether that property's
' setter is authorized. A binding to itself gets no change notification, so user changes and
' Loaded force the binding target to refresh.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects

Namespace Authorization.CustomElements
Public Class SecurableTextBox : Inherits TextBox
    Private _authAspect As AuthorizationAspect

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The binding is set up after base initialization, so the Text binding from markup can be in
    ''' place when the converter looks for it.
    ''' </summary>
    Protected Overrides Sub OnInitialized(ByVal e As System.EventArgs)
        MyBase.OnInitialized(e)

        Dim converter As New SecuredFrameworkElementToIsAuthorizedConverter
        Dim binding As New Binding()
        binding.RelativeSource = New RelativeSource(RelativeSourceMode.Self)
        binding.Converter = converter
        ' Tells the converter which property's binding path names the DataContext property to
        ' check.
        binding.ConverterParameter = TextBox.TextProperty

        Me.SetBinding(IsEnabledProperty, binding)

        AddHandler AuthProvider.Instance.UserChanged, AddressOf OnUserChanged
        AddHandler Me.Loaded, AddressOf OnSelfLoaded
        AddHandler Me.Unloaded, AddressOf OnSelfUnloaded
    End Sub

    Protected Overrides Sub OnVisualParentChanged(ByVal oldParent As System.Windows.DependencyObject)
        MyBase.OnVisualParentChanged(oldParent)
    End Sub

    Private Sub OnUserChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' UpdateTarget re-runs the converter against the current user.
        Me.GetBindingExpression(IsEnabledProperty).UpdateTarget()
    End Sub

    Private Sub OnSelfLoaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Removing first keeps the handler from being attached twice, since the constructor path
        ' has already subscribed it.
        RemoveHandler AuthProvider.Instance.UserChanged, AddressOf OnUserChanged
        AddHandler AuthProvider.Instance.UserChanged, AddressOf OnUserChanged
        Dim expression As BindingExpression = Me.GetBindingExpression(IsEnabledProperty)
        ' Refreshes after Loaded in case the user or the DataContext changed while the box was
        ' unloaded.
        If expression IsNot Nothing Then expression.UpdateTarget()
    End Sub

    Private Sub OnSelfUnloaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        RemoveHandler AuthProvider.Instance.UserChanged, AddressOf OnUserChanged
    End Sub



End Class
End Namespace
