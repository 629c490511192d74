' Lays out the connector cells of a cue grid in one column, placing each beside the row it belongs
' to. Row heights and connector cells come from a shared CueGridLogic. Its PropertyChanged and
' RowHeaderNeedResize events make the panel sync its Children and run layout again.
' MeasureOverride records each row's vertical center, keyed by the row header's data, and
' ArrangeOverride reuses those centers, so arrange depends on the measure pass before it.
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Collections.Generic
Imports System.Linq
Imports Zenletix.SpikemarkWPF.ViewModels
Imports System.Windows.Media
Imports Zenletix.SpikemarkCore
Imports System.ComponentModel
Imports Petzold.Media3D
Imports Zenletix.SpikemarkCore.CueLinks


Namespace Controls.CueGrid
    Public Class CueGridRowConnectors
        Inherits Panel


        Public Sub New(ByVal selectionManager As IStagehandSelectionManager)
            MyBase.New()
            ' Assigning the field directly attaches no event handlers, so the panel only follows
            ' logic changes once LogicController is set.
            _logic = New CueGridLogic(selectionManager)
            Background = Media.Brushes.Wheat

        End Sub



        Private _logic As CueGridLogic
        Public Property LogicController As CueGridLogic
            Get
                Return _logic
            End Get
            Set(value As CueGridLogic)
                If value IsNot _logic Then


                    ' The old controller is unhooked first so that a replaced controller no longer
                    ' drives this panel's layout.
                    If _logic IsNot Nothing Then
                        RemoveHandler _logic.PropertyChanged, AddressOf LogicUpdated
                        RemoveHandler _logic.RowHeaderNeedResize, AddressOf NeedResize
                    End If
                    _logic = value
                    AddHandler _logic.PropertyChanged, AddressOf LogicUpdated
                    AddHandler _logic.RowHeaderNeedResize, AddressOf NeedResize
                End If
            End Set
        End Property

        Private Sub LogicUpdated(sender As Object, e As PropertyChangedEventArgs)

            ' Children are synced to the cells in RowConnectors. Missing presenters are added, and
            ' any child not among them is removed by walking backwards, so removals don't shift
            ' the indices still to visit.
            If e.PropertyName.Equals("RowConnectors") Then
                Dim childrenToKeep As New List(Of UIElement)
                For Each cell As IGridCell In _logic.RowConnectors.Values
                    If Not Children.Contains(cell.Presenter) Then
                        Children.Add(cell.Presenter)
                    End If
                    childrenToKeep.Add(cell.Presenter)
                Next

                For ix As Integer = Children.Count - 1 To 0 Step -1
                    If Not childrenToKeep.Contains(Children(ix)) Then
                        Children.Remove(Children(ix))
                    End If
                Next
                InvalidateMeasure()
                InvalidateArrange()
            ElseIf e.PropertyName.Equals("Rows") Then
                InvalidateMeasure()
                InvalidateMeasure()
            End If
        End Sub
        Private Sub NeedResize(sender As Object, e As EventArgs)
            InvalidateMeasure()
            InvalidateArrange()
        End Sub

        Private _sizeChildrenTotal As Windows.Size
        Private _rowCenters As New Dictionary(Of Object, Double)

        Protected Overrides Function MeasureOverride(availableSize As Windows.Size) As Windows.Size
            _sizeChildrenTotal = New Size(0, 0)

            _rowCenters.Clear()

            For Each row As Row In _logic.Rows
                ' Rows are stacked top to bottom, so with heights 30 and 50 the centers are 15 and
                ' 55 and the total height is 80.
                _rowCenters(row.Header.Data) = _sizeChildrenTotal.Height + row.DesiredHeight / 2
                _sizeChildrenTotal.Height += row.DesiredHeight
            Next

            For Each linkConnector As IGridCell In _logic.RowConnectors.Values
                ' Connectors are given unlimited space, so the column width is the widest
                ' connector's natural width.
                linkConnector.Presenter.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
                _sizeChildrenTotal.Width = Math.Max(linkConnector.Presenter.DesiredSize.Width, _sizeChildrenTotal.Width)
            Next

            Return _sizeChildrenTotal
        End Function

        Protected Overrides Function ArrangeOverride(finalSize As Windows.Size) As Windows.Size
            Dim point As New Point(0, 0)
            For Each linkConnector As IGridCell In _logic.RowConnectors.Values
                ' Each connector's RowHeaderObject must be a row Header.Data recorded in the last
                ' measure pass, otherwise this lookup throws.
                Dim rowCenter As Double = _rowCenters(linkConnector.RowHeaderObject)
                Dim left As Double = _sizeChildrenTotal.Width
                ' Connectors are right-aligned and centered on their row. With a column width of
                ' 60, a 40×20 connector on a row centered at 55 spans X 20 to 60 and Y 45 to 65.
                Dim pt1 As New Point(left - linkConnector.Presenter.DesiredSize.Width, rowCenter - linkConnector.Presenter.DesiredSize.Height / 2)
                Dim pt2 As New Point(pt1.X + linkConnector.Presenter.DesiredSize.Width, pt1.Y + linkConnector.Presenter.DesiredSize.Height)
                linkConnector.Presenter.Arrange(New Rect(pt1, pt2))
            Next
            Return finalSize
        End Function
    End Class
End Namespace
