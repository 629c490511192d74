Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup

Namespace Controls.CueGrid
Public Class CueGridColumnHeaders
    Inherits Panel

    Public Sub New(ByVal selectionManager As ViewModels.IStagehandSelectionManager)
        _logic = New CueGridLogic(selectionManager)
    End Sub

    Public Property LogicController As CueGridLogic
        Get
            Return _logic
        End Get
        Set(ByVal value As CueGridLogic)
            ' Setting the same controller again returns early, so nothing is detached and
            ' re-attached.
            If value Is _logic Then Return

            If Not _logic Is Nothing Then
                RemoveHandler _logic.PropertyChanged, AddressOf LogicUpdated
                RemoveHandler _logic.ColHeaderNeedResize, AddressOf NeedResize
            End If

            _logic = value

            ' The value must not be Nothing; AddHandler on a Nothing controller throws
            ' NullReferenceException.
            AddHandler _logic.PropertyChanged, AddressOf LogicUpdated
            AddHandler _logic.ColHeaderNeedResize, AddressOf NeedResize
        End Set
    End Property
    Private Sub LogicUpdated(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If e.PropertyName.Equals("Columns") Then
            Dim newChildren As New List(Of IGridCell)
            For Each item As Column In _logic.Columns
                If Not Children.Contains(CType(item.Header.Presenter, UIElement)) Then
                    Children.Add(CType(item.Header.Presenter, UIElement))
                End If
                ' Holds every current header presenter, old or new, so the removal pass keeps all
                ' of them.
                newChildren.Add(CType(item.Header.Presenter, IGridCell))
            Next

            'Any UI elements in Children that no longer show up in Logic should be removed
            For i = Children.Count() - 1 To 0 Step -1
                If Not newChildren.Contains(CType(Children(i), IGridCell)) Then
                    ' Walking backwards lets removal happen without skipping the next child.
                    Children.Remove(Children(i))
                End If
            Next
            Me.InvalidateMeasure()
            Me.InvalidateArrange()
        End If
    End Sub


    Private Sub NeedResize(ByVal sender As Object, ByVal e As EventArgs)
        Me.InvalidateMeasure()
        Me.InvalidateArrange()
    End Sub

    Protected Overrides Function MeasureOverride(ByVal availableSize As Size) As Size

        For Each item As UIElement In Children
            ' Infinite space lets each header report its natural size, which the arrange step
            ' needs for centring.
            item.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
        Next

        'For this pass, walk the columns, get the desired sizes,
        'and track how much space they take up in terms of height and width.
        _sizeChildrenTotal = New Size(0, 0)
        For Each item As Column In _logic.Columns
            Dim dw = item.DesiredWidth
            _sizeChildrenTotal.Width += dw
            ' The strip is as tall as its tallest header.
            _sizeChildrenTotal.Height = Math.Max(item.Header.Presenter.DesiredSize.Height, _sizeChildrenTotal.Height)
        Next
        Return _sizeChildrenTotal
    End Function

    Private Dim _sizeChildrenTotal As Size

    Protected Overrides Function ArrangeOverride(ByVal finalSize As Size) As Size
        'For this pass start out with 0,0 and build up iteratively
        Dim arrangedPoint As Point = New Point(0, 0)
        For Each item As Column In _logic.Columns
            'Calculate the rectangle for this item, centered in its column
            Dim headerPoint As Point = New Point(arrangedPoint.X + item.DesiredWidth / 2 - item.Header.Presenter.DesiredSize.Width / 2, arrangedPoint.Y)

            'Arrange the header with that Rect
            item.Header.Presenter.Arrange(New Rect(headerPoint, item.Header.Presenter.DesiredSize))
            'Move the x over by the width of the column just arranged
            arrangedPoint.X += item.DesiredWidth
        Next

        Return finalSize
    End Function

    Private Dim _logic As CueGridLogic

End Class
End Namespace
