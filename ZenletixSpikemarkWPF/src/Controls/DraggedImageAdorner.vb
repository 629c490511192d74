' Draws a half-transparent copy of an image as an adorner on the given adorner layer, centered on
' that layer's origin. The constructor records the image's size and offsets and attaches the
' adorner at once, OnRender paints from those stored values, and Detach takes it off the layer
' again.
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media

Namespace Controls
Public Class DraggedImageAdorner
    Inherits Adorner

    Private ReadOnly _thumbnail As ImageSource
    Private ReadOnly _left As Double
    Private ReadOnly _top As Double
    Private ReadOnly _width As Double
    Private ReadOnly _height As Double
    Private ReadOnly _adornerLayer As AdornerLayer

    Public Sub New(adornerLayer As AdornerLayer, thumbnail As ImageSource)
        MyBase.New(adornerLayer)
        _adornerLayer = adornerLayer
        _thumbnail = thumbnail
        _width = _thumbnail.Width
        _height = _thumbnail.Height
        ' Halving the size centers the picture on the origin: a 64 by 40 image gets a rectangle
        ' starting at (-32, -20).
        _left = -_width / 2.0
        _top = -_height / 2.0
        ' Hit testing is off so mouse input passes through to elements underneath.
        IsHitTestVisible = False
        _adornerLayer.Add(Me)
    End Sub

    Protected Overrides Sub OnRender(drawingContext As DrawingContext)
        MyBase.OnRender(drawingContext)
        Dim dragRect = New System.Windows.Rect(_left, _top, _width, _height)
        Dim b = New ImageBrush(_thumbnail)
        b.Opacity = 0.5
        drawingContext.DrawRectangle(b, Nothing, dragRect)
    End Sub

    Public Sub Detach()
        _adornerLayer.Remove(Me)
    End Sub
End Class
End Namespace
