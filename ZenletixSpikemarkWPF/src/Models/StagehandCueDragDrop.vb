' Implements stagehand drag-and-drop. A press records the item and start point, the first move
' afterwards starts a WPF drag carrying the currently selected stagehands, and drop targets read
' that list back. During the drag, a semi-transparent adorner on the main window's adorner layer
' shows a picture of the dragged item and follows the mouse through GiveFeedback. StartDragDrop
' must come before BeginMove, because BeginMove acts only once per press and only while the left
' button is held.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports Zenletix.SpikemarkWPF.Controls.DragDropListView
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace Models
    Public Class StagehandCueDragDrop
        Implements IStagehandDragDropFunctionality

        ''' <summary>
        ''' Custom data format key: EnterDropZone rejects drags without it, and DropHappened reads
        ''' the list stored under it.
        ''' </summary>
        Public Const DRAGGING_FORMAT As String = "draggingStagehands"

        ''' <summary>
        ''' Set by StartDragDrop and cleared by the first BeginMove, so one press starts at most one
        ''' drag.
        ''' </summary>
        Private _draggingStagehandStarted As Boolean = False
        Private _draggingStartPoint As Point
        Private _dragAdorner As DragAdorner
        Private _draggingItem As FrameworkElement
        Private ReadOnly _selectionManager As IStagehandSelectionManager

        Public Sub New(stagehandSelectionManager As IStagehandSelectionManager)
            _selectionManager = stagehandSelectionManager
        End Sub

        Public Sub StartDragDrop(sender As FrameworkElementData, e As ICCIMouseArgs) Implements IStagehandDragDropFunctionality.StartDragDrop
            _draggingItem = sender.Element
            _draggingStartPoint = MouseUtilities.GetMousePosition(_draggingItem)
            _draggingStagehandStarted = True
        End Sub

        Public Sub BeginMove(sender As FrameworkElementData, e As ICCIMouseArgs) Implements IStagehandDragDropFunctionality.BeginMove
            If _draggingStagehandStarted Then
                _draggingStagehandStarted = False
                If e.LeftButton = MouseButtonState.Pressed Then
                    Dim position = MouseUtilities.GetMousePosition(_draggingItem)
                    Dim diff = _draggingStartPoint - position

                    Dim selectedStagehands = _selectionManager.SelectedStagehands.ToList
                    Dim data = New DataObject(DRAGGING_FORMAT, selectedStagehands)
                    Dim baseAdorner = InitializeAdornerLayer()
                    ' DoDragDrop blocks until the drag ends, so the cleanup below runs only after
                    ' the drop or cancel.
                    DragDrop.DoDragDrop(sender.Element, data, DragDropEffects.Move)

                    ' Without this call, there would be a nasty memory leak.
                    If _dragAdorner IsNot Nothing Then
                        ' When no adorner was created (no single selected stagehand), nothing is
                        ' removed and _draggingItem is kept.
                        baseAdorner.Remove(_dragAdorner)
                        _dragAdorner = Nothing
                        _draggingItem = Nothing
                    End If
                End If
            End If
        End Sub

        Public Sub GiveFeedback() Implements IStagehandDragDropFunctionality.GiveFeedback
            UpdateAdorner()
        End Sub

        Private Sub UpdateAdorner()
            If _dragAdorner IsNot Nothing AndAlso _draggingItem IsNot Nothing Then
                Dim position = MouseUtilities.GetMousePosition(_draggingItem)
                ' The offset is relative to the press point: pressed at (10, 5) and now at (40,
                ' 25), the adorner moves by (30, 20).
                Dim offsetY = position.Y - _draggingStartPoint.Y
                Dim offsetX = position.X - _draggingStartPoint.X
                _dragAdorner.SetOffsets(offsetX, offsetY)
            End If
        End Sub

        Public Sub EnterDropZone(e As ICCIDragArgs) Implements IStagehandDragDropFunctionality.EnterDropZone
            ' Only sets the effect to None for data without the format; for matching data, the
            ' effects passed in are left as they are.
            If e.Data.GetDataPresent(DRAGGING_FORMAT) = False Then
                e.Effects = DragDropEffects.None
            End If
        End Sub

        Public Function DropHappened(e As ICCIDragArgs) As List(Of StagehandVM) Implements IStagehandDragDropFunctionality.DropHappened
            ' Returns Nothing if the stored data is not a List(Of StagehandVM).
            Return TryCast(e.Data.GetData(DRAGGING_FORMAT), List(Of StagehandVM))
        End Function

        Private Function InitializeAdornerLayer() As AdornerLayer
            ' With no single selected stagehand, no adorner is built, but the layer is still
            ' returned to the caller.
            If _selectionManager.SelectedStagehand Is Nothing Then
                Return AdornerLayer.GetAdornerLayer(DirectCast(Application.Current.MainWindow.Content, Visual))
            End If

            Dim dragAdornerBrush As VisualBrush
            ' Multiple selection, or a stagehand with a parent or children, gets a stacked
            ' picture; a lone stagehand gets a plain copy of the item.
            If _selectionManager.SelectedStagehands.Count > 1 Then
                dragAdornerBrush = CreateStackedBrush()
            ElseIf _selectionManager.SelectedStagehand.HasChildren Or _selectionManager.SelectedStagehand.HasParent Then
                dragAdornerBrush = CreateStackedBrush()
            Else
                dragAdornerBrush = New VisualBrush(_draggingItem)
            End If

            _dragAdorner = New DragAdorner(_draggingItem, _draggingItem.RenderSize, dragAdornerBrush)
            _dragAdorner.Opacity = 0.8

            Dim layer = AdornerLayer.GetAdornerLayer(DirectCast(Application.Current.MainWindow.Content, Visual))
            layer.Add(_dragAdorner)
            Return layer
        End Function

        ''' <summary>
        ''' Draws the dragged item three times in one grid cell, each 375x25, with margins shifted
        ''' in steps of 10, so the copies overlap like a stacked deck and later children draw on
        ''' top.
        ''' </summary>
        Private Function CreateStackedBrush() As VisualBrush
            Dim masterVisual = New VisualBrush(_draggingItem)

            Dim stackGrid = New Grid()
            Dim columnDef1 = New ColumnDefinition()
            Dim rowDef1 = New RowDefinition()
            stackGrid.ColumnDefinitions.Add(columnDef1)
            stackGrid.RowDefinitions.Add(rowDef1)

            Dim bottomRect = New Rectangle()
            bottomRect.Width = 375
            bottomRect.Height = 25
            bottomRect.Fill = masterVisual
            bottomRect.Margin = New Thickness(20, 0, 0, 0)
            Grid.SetRow(bottomRect, 0)
            Grid.SetColumn(bottomRect, 0)
            stackGrid.Children.Add(bottomRect)

            Dim middleRect = New Rectangle()
            middleRect.Width = 375
            middleRect.Height = 25
            middleRect.Fill = masterVisual
            middleRect.Margin = New Thickness(10, 10, 0, 0)
            Grid.SetRow(middleRect, 0)
            Grid.SetColumn(middleRect, 0)
            stackGrid.Children.Add(middleRect)

            Dim topRect = New Rectangle()
            topRect.Width = 375
            topRect.Height = 25
            topRect.Fill = masterVisual
            topRect.Margin = New Thickness(0, 20, 0, 0)
            Grid.SetRow(topRect, 0)
            Grid.SetColumn(topRect, 0)
            stackGrid.Children.Add(topRect)

            Return New VisualBrush(stackGrid)
        End Function
    End Class
End Namespace
