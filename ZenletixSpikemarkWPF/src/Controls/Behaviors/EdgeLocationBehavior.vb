' Publishes where an element sits inside the application's main window. Setting the attached
' EdgesEnabled flag to True subscribes the element's SizeChanged event and computes its edges at
' once, and each later resize computes them again. The four results are written to the attached
' LeftEdge, TopEdge, RightEdge and BottomEdge properties, so XAML can bind to them. Setting the
' flag to False only unsubscribes and leaves the last values in place.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Printing

Namespace Controls.Behaviors
Public Class EdgeLocationBehavior

    ''' <summary>
    ''' The callback runs only when the value actually changes, so setting True twice never adds the
    ''' SizeChanged handler twice.
    ''' </summary>
    Public Shared ReadOnly EdgesEnabledProperty As DependencyProperty =           DependencyProperty.RegisterAttached( _
        "EdgesEnabled", _
        GetType(Boolean), _
        GetType(EdgeLocationBehavior), _
        New FrameworkPropertyMetadata(AddressOf OnEnableChanged))

    ''' <summary>
    ''' A Nothing element returns False instead of throwing, and the matching setter quietly ignores
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetEdgesEnabledProperty(ByVal frameworkElement As FrameworkElement) As Boolean
        If frameworkElement Is Nothing Then Return False
        Return CBool(frameworkElement.GetValue(EdgesEnabledProperty))
    End Function

    Public Shared Sub SetEdgesEnabledProperty(ByVal frameworkElement As FrameworkElement, ByVal value As Boolean)
        If frameworkElement Is Nothing Then Return
        frameworkElement.SetValue(EdgesEnabledProperty, value)
    End Sub

    Private Shared Sub OnEnableChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' This is a direct cast, so attaching the flag to anything that is not a FrameworkElement
        ' throws InvalidCastException.
        Dim frameworkElement = CType(d, FrameworkElement)

        If CBool(e.NewValue) Then
            AddHandler frameworkElement.SizeChanged, AddressOf OnFrameworkElementSizeChanged
            UpdateEdgePoint(frameworkElement)
        Else
            RemoveHandler frameworkElement.SizeChanged, AddressOf OnFrameworkElementSizeChanged
        End If     
    End Sub

    ''' <summary>
    ''' This fires on every layout size change of the element itself, so the edges follow its
    ''' resizes.
    ''' </summary>
    Private Shared Sub OnFrameworkElementSizeChanged(ByVal sender As Object, ByVal e As SizeChangedEventArgs)
        UpdateEdgePoint(CType(sender, FrameworkElement))
    End Sub

    Private Shared Sub UpdateEdgePoint(ByVal frameworkElement As FrameworkElement)
        ' Translating (0,0) yields the element's top-left corner in main-window coordinates,
        ' whatever the variable's name suggests. For example, a 100x50 element placed at (10,20)
        ' gives Left 10, Top 20, Right 110 and Bottom 70.
        Dim elementUpperRightInMainWindow = frameworkElement.TranslatePoint(New Point(0, 0), Application.Current.MainWindow)
        Dim rightEdge As Double, bottomEdge As Double
        ' Right and bottom are the origin plus ActualWidth and ActualHeight, which is the rendered
        ' size after layout.
        rightEdge = elementUpperRightInMainWindow.X + frameworkElement.ActualWidth
        bottomEdge = elementUpperRightInMainWindow.Y + frameworkElement.ActualHeight
        ' SetCurrentValue changes the value without replacing its source, so bindings set on the
        ' edge properties stay in place.
        frameworkElement.SetCurrentValue(LeftEdgeProperty, elementUpperRightInMainWindow.X)
        frameworkElement.SetCurrentValue(TopEdgeProperty, elementUpperRightInMainWindow.Y)
        frameworkElement.SetCurrentValue(RightEdgeProperty, rightEdge)
        frameworkElement.SetCurrentValue(BottomEdgeProperty, bottomEdge)
    End Sub


    ''' <summary>
    ''' This is registered without metadata, so each edge reads 0.0 until UpdateEdgePoint runs.
    ''' </summary>
    Public Shared ReadOnly LeftEdgeProperty As DependencyProperty = _
        DependencyProperty.RegisterAttached( _
            "LeftEdge", _
            GetType(Double), _
            GetType(EdgeLocationBehavior))

    Public Shared Function GetLeftEdge(ByVal frameworkElement As FrameworkElement) As Double
        ' A Nothing element returns the sentinel -2.2 rather than throwing, and all four edge
        ' getters use the same value.
        If frameworkElement Is Nothing Then Return -2.2
        Return CDbl(frameworkElement.GetValue(LeftEdgeProperty))
    End Function

    Public Shared Sub SetLeftEdge(ByVal frameworkElement As FrameworkElement, ByVal value As Double)
        If frameworkElement Is Nothing Then Return
        frameworkElement.SetValue(LeftEdgeProperty, value)
    End Sub

    Public Shared ReadOnly TopEdgeProperty As DependencyProperty = _
        DependencyProperty.RegisterAttached( _
            "TopEdge", _
            GetType(Double), _
            GetType(EdgeLocationBehavior))

    Public Shared Function GetTopEdge(ByVal frameworkElement As FrameworkElement) As Double
        If frameworkElement Is Nothing Then Return -2.2
        Return CDbl(frameworkElement.GetValue(TopEdgeProperty))
    End Function

    Public Shared Sub SetTopEdge(ByVal frameworkElement As FrameworkElement, ByVal value As Double)
        If frameworkElement Is Nothing Then Return
        frameworkElement.SetValue(TopEdgeProperty, value)
    End Sub

    Public Shared ReadOnly RightEdgeProperty As DependencyProperty = _
    DependencyProperty.RegisterAttached( _
        "RightEdge", _
        GetType(Double), _
        GetType(EdgeLocationBehavior))

    Public Shared Function GetRightEdge(ByVal frameworkElement As FrameworkElement) As Double
        If frameworkElement Is Nothing Then Return -2.2
        Return CDbl(frameworkElement.GetValue(RightEdgeProperty))
    End Function

    Public Shared Sub SetRightEdge(ByVal frameworkElement As FrameworkElement, ByVal value As Double)
        If frameworkElement Is Nothing Then Return
        frameworkElement.SetValue(RightEdgeProperty, value)
    End Sub

    Public Shared ReadOnly BottomEdgeProperty As DependencyProperty = _
    DependencyProperty.RegisterAttached( _
        "BottomEdge", _
        GetType(Double), _
        GetType(EdgeLocationBehavior))

    Public Shared Function GetBottomEdge(ByVal frameworkElement As FrameworkElement) As Double
        If frameworkElement Is Nothing Then Return -2.2 'If element is not found set default value to a negative number
        Return CDbl(frameworkElement.GetValue(BottomEdgeProperty))
    End Function

    Public Shared Sub SetBottomEdge(ByVal frameworkElement As FrameworkElement, ByVal value As Double)
        If frameworkElement Is Nothing Then Return
        frameworkElement.SetValue(BottomEdgeProperty, value)
    End Sub


End Class
End Namespace
