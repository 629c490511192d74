' Offers three Boolean switches for enabling WPF elements, and each defaults to True. The attached
' IsEnabled value is only stored. ChildIsEnabled is pushed onto the control's direct visual
' children. The attached IsEnabledOverride value is copied onto the element's own IsEnabled. The
' two switches with callbacks act only when the value changes, not at load.
Imports System.Windows
Imports System.Windows.Controls

Namespace Controls.IsEnableOverride
Public Class IsEnabledOverride
    ''' <summary>
    ''' Registered without a change callback, so setting it only stores the value for GetIsEnabled
    ''' to read.
    ''' </summary>
    Public Shared ReadOnly IsEnabledProperty As DependencyProperty =
    DependencyProperty.RegisterAttached("IsEnabled", GetType(Boolean), GetType(IsEnabledOverride), New PropertyMetadata(True))

    Public Shared Sub SetIsEnabled(ByVal element As DependencyObject, ByVal value As Boolean)
        element.SetValue(IsEnabledProperty, value)
    End Sub

    Public Shared Function GetIsEnabled(ByVal element As DependencyObject) As Boolean
        Return CBool(element.GetValue(IsEnabledProperty))
    End Function
End Class

''' <summary>
''' ContentControl that adds a ChildIsEnabled property for those
''' times when you want to disable their children.
''' </summary>
Public Class CustomContentControl
    Inherits ContentControl

    ''' <summary>
    ''' Has no access modifier, so it is private to the class; with the default True, the callback
    ''' first runs when the value is set to False.
    ''' </summary>
    Shared ReadOnly ChildIsEnabledProperty As DependencyProperty = DependencyProperty.Register("ChildIsEnabled", GetType(Boolean), GetType(CustomContentControl), New PropertyMetadata(True, New PropertyChangedCallback(AddressOf OnChildIsEnabledChanged)))

    Private Shared Sub OnChildIsEnabledChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim c As CustomContentControl = d
        c.UpdateChildIsEnabledProperty()
    End Sub

    Private Sub UpdateChildIsEnabledProperty()
        ' Walks only direct visual children, so deeper descendants are not touched, and children
        ' added after the last change keep their own IsEnabled.
        For Each child As DependencyObject In GetVisualChildren()
            If TypeOf child Is UIElement Then
                DirectCast(child, UIElement).IsEnabled = Me.ChildIsEnabled
            End If
        Next
    End Sub

    Public Property ChildIsEnabled() As Boolean
        Get
            Return CBool(GetValue(ChildIsEnabledProperty))
        End Get
        Set(value As Boolean)
            SetValue(ChildIsEnabledProperty, value)
        End Set
    End Property

    Private Iterator Function GetVisualChildren() As IEnumerable(Of DependencyObject)
        ' With no visual children yet, the loop yields nothing and the change reaches no element.
        For i As Integer = 0 To Windows.Media.VisualTreeHelper.GetChildrenCount(Me) - 1
            Yield Windows.Media.VisualTreeHelper.GetChild(Me, i)
        Next
    End Function
End Class

''' <summary>
''' CustomProperties class
''' </summary>
Public Class CustomProperties
    ' Using a DependencyProperty as the backing store for IsEnabledOverride.  This enables animation, styling, binding, etc...
    Public Shared ReadOnly IsEnabledOverrideProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("IsEnabledOverride", GetType(Boolean), GetType(CustomProperties), New PropertyMetadata(True, New PropertyChangedCallback(AddressOf OnIsEnabledOverrideChanged)))

    Public Shared Sub SetIsEnabledOverride(ByVal element As UIElement, ByVal value As Boolean)
        element.SetValue(IsEnabledOverrideProperty, value)
    End Sub

    Public Shared Function GetIsEnabledOverride(ByVal element As UIElement) As Boolean
        Return CBool(element.GetValue(IsEnabledOverrideProperty))
    End Function

    Private Shared Sub OnIsEnabledOverrideChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' Targets that are not UIElements are skipped; for a Button, False disables it and True
        ' enables it again.
        Dim element As UIElement = TryCast(d, UIElement)
        If element IsNot Nothing Then
            element.IsEnabled = CBool(e.NewValue)
        End If
    End Sub
End Class
End Namespace
