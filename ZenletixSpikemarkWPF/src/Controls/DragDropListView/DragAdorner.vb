Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Shapes

Namespace Controls.DragDropListView

    ''' <summary>
    ''' Image of a dragged element, painted with the given brush at the element's size. It follows
    ''' the mouse through SetOffsets and lets all mouse input through.
    ''' </summary>
    Public Class DragAdorner
        Inherits Adorner

        Private ReadOnly _child As Rectangle
        Private _leftOffset As Double
        Private _topOffset As Double

        Public Sub New(adornedElement As UIElement, size As Size, brush As Brush)
            MyBase.New(adornedElement)
            _child = New Rectangle With {.Width = size.Width, .Height = size.Height, .Fill = brush, .IsHitTestVisible = False}
            IsHitTestVisible = False
            AddVisualChild(_child)
        End Sub

        ''' <summary>
        ''' Moves the image by (left, top) from the adorned element and redraws it.
        ''' </summary>
        Public Sub SetOffsets(left As Double, top As Double)
            _leftOffset = left
            _topOffset = top
            Dim layer = TryCast(Parent, AdornerLayer)
            If layer IsNot Nothing Then layer.Update(AdornedElement)
        End Sub

        Protected Overrides Function MeasureOverride(constraint As Size) As Size
            _child.Measure(constraint)
            Return _child.DesiredSize
        End Function

        Protected Overrides Function ArrangeOverride(finalSize As Size) As Size
            _child.Arrange(New Rect(finalSize))
            Return finalSize
        End Function

        Protected Overrides ReadOnly Property VisualChildrenCount As Integer
            Get
                Return 1
            End Get
        End Property

        Protected Overrides Function GetVisualChild(index As Integer) As Visual
            Return _child
        End Function

        Public Overrides Function GetDesiredTransform(transform As GeneralTransform) As GeneralTransform
            Dim result As New GeneralTransformGroup()
            result.Children.Add(MyBase.GetDesiredTransform(transform))
            result.Children.Add(New TranslateTransform(_leftOffset, _topOffset))
            Return result
        End Function

    End Class

End Namespace
