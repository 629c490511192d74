' Lays out a cue grid's row headers in a single column, each centered on its row's vertical slot
' and stretched to the widest header. The header list follows the shared CueGridLogic. A "Rows"
' change syncs Children with the rows' header presenters, and RowHeaderNeedResize runs layout
' again. Measure records row centers keyed by header data, and arrange looks them up.
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Collections.Generic
Imports System.Linq
Imports Zenletix.SpikemarkWPF.ViewModels
Imports System.ComponentModel

Namespace Controls.CueGrid
    Public Class CueGridRowHeaders
        Inherits Panel

        Public Sub New(ByVal selectionManager As IStagehandSelectionManager)
            MyBase.New()
            ' No handlers are attached here, so events are only followed once LogicController is
            ' assigned.
            _logic = New CueGridLogic(selectionManager)
        End Sub

        Private _logic As CueGridLogic
        Public Property LogicController As CueGridLogic
            Get
                Return _logic
            End Get
            Set(value As CueGridLogic)
                If value IsNot _logic Then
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

            ' Only a Rows change matters here. Headers not in the current rows are removed,
            ' iterating from the end so that a removal doesn't skip a child.
            If e.PropertyName.Equals("Rows") Then
                Dim childrenToKeep As New List(Of UIElement)
                For Each row As Row In _logic.Rows
                    If Not Children.Contains(row.Header.Presenter) Then
                        Children.Add(row.Header.Presenter)
                    End If
                    childrenToKeep.Add(row.Header.Presenter)
                Next

                For ix As Integer = Children.Count - 1 To 0 Step -1
                    If Not childrenToKeep.Contains(Children(ix)) Then
                        Children.Remove(Children(ix))
                    End If
                Next
                InvalidateMeasure()
                InvalidateArrange()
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
                ' Rows stack as in the connector panel: heights 30 and 50 give centers 15 and 55.
                ' The width is the widest DesiredSize the header presenters already hold, since
                ' they are not measured here.
                _rowCenters(row.Header.Data) = _sizeChildrenTotal.Height + row.DesiredHeight / 2
                _sizeChildrenTotal.Height += row.DesiredHeight
                _sizeChildrenTotal.Width = Math.Max(row.Header.Presenter.DesiredSize.Width, _sizeChildrenTotal.Width)
            Next

            Return _sizeChildrenTotal
        End Function

        Protected Overrides Function ArrangeOverride(finalSize As Windows.Size) As Windows.Size
            Dim point As New Windows.Point(0, 0)

            For Each cell As UIElement In Children
                ' Every child must implement IGridCell, and its RowHeaderObject must be a key
                ' recorded during measure, or the cast or the lookup throws.
                Dim row As IGridCell = cell
                Dim rowCenter As Double = _rowCenters(row.RowHeaderObject)

                ' Each header fills the full column width at its own height, so a 20-high header
                ' on a row centered at 55 sits from Y 45 to 65.
                Dim pt1 As New Point(0, rowCenter - row.Presenter.DesiredSize.Height / 2)
                cell.Arrange(New Rect(pt1, New Size(_sizeChildrenTotal.Width, row.Presenter.DesiredSize.Height)))

            Next


            Return finalSize
        End Function

    End Class

End Namespace
