Imports System.Windows

Namespace Resources.Styles

    ''' <summary>
    ''' Binding proxy placed in a control's resources: it holds the control's DataContext in
    ''' DataWindowHandlerDataContext, so elements outside the visual tree can bind to it through
    ''' {StaticResource}.
    ''' </summary>
    Public Class DataWindowHandlerBindingProxy
        Inherits Freezable

        Public Shared ReadOnly DataWindowHandlerDataContextProperty As DependencyProperty = DependencyProperty.Register("DataWindowHandlerDataContext", GetType(Object), GetType(DataWindowHandlerBindingProxy), New PropertyMetadata(Nothing))
        Public Property DataWindowHandlerDataContext As Object
            Get
                Return GetValue(DataWindowHandlerDataContextProperty)
            End Get
            Set(value As Object)
                SetValue(DataWindowHandlerDataContextProperty, value)
            End Set
        End Property

        Protected Overrides Function CreateInstanceCore() As Freezable
            Return New DataWindowHandlerBindingProxy()
        End Function

    End Class

End Namespace
