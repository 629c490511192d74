' A row of the cue grid that keeps a header cell, an index and a cached desired height. Its cells
' are always fetched from the shared CueGridLogic, not stored here. Heights are found by measuring
' each cell's presenter with unbounded space, either by a full rescan or by an incremental check
' when one cell changes. Rows sort by the ID of the cue held in the header's Data.
Imports System.Windows

Namespace Controls.CueGrid
Public Class Row
    Implements IComparable(Of Row)
    Private _index As Integer
    Private _header As IGridCell
    Private _logic As CueGridLogic
    Private _desiredHeight As Double
    Private _indentationLevel As Integer

    Public Sub New(logic As CueGridLogic)
        Me._logic = logic
    End Sub

    Public Property Index As Integer
        Get
            Return Me._index
        End Get
        Set(value As Integer)
            If value <> Me._index Then
                Me._index = value
            End If
        End Set
    End Property

    Public ReadOnly Property MinHeight As Double
        Get
            ' Without a header the row has no minimum height.
            If Me._header Is Nothing Then
                Return 0
            Else
                Return Me._header.Presenter.DesiredSize.Height
            End If
        End Get
    End Property

    Property Header As IGridCell
        Get
            Return Me._header
        End Get
        Set(value As IGridCell)
            If value IsNot Me._header Then

                Me._header = value
                ' Assigning a different header asks the grid logic to resize that header cell.
                Me._logic.ForceCellResize(Me.Header)

            End If
        End Set
    End Property


    Public ReadOnly Property Cells As List(Of IGridCell)
        Get
            ' This list is rebuilt by the grid logic on every read, so loops should read it once.
            Return Me._logic.GetRowCells(Me)
        End Get
    End Property


    ''' <summary>
    ''' Recomputes the desired row height (from all cells in row)
    ''' </summary>
    Public Sub RecomputeDesiredHeight()
        Dim newHeight As Double = 0
        Dim infiniteSize As New Size(Double.PositiveInfinity, Double.PositiveInfinity)
        For Each cell As IGridCell In Me.Cells
            Dim cp As FrameworkElement = cell.Presenter
            cp.Measure(infiniteSize)
            newHeight = Math.Max(newHeight, cp.DesiredSize.Height)


        Next

        ' The header must be set before this runs, because it is measured unconditionally and its
        ' height is part of the maximum.
        Me._header.Presenter.Measure(infiniteSize)
        Me._desiredHeight = Math.Max(newHeight, Me._header.Presenter.DesiredSize.Height)

    End Sub

    Public Sub RecomputeDesiredHeight(newCell As IGridCell)
        Dim infiniteSize As New Size(Double.PositiveInfinity, Double.PositiveInfinity)
        newCell.Presenter.Measure(infiniteSize)

        ' A taller cell raises the height at once. Anything else may need a full rescan, because
        ' the changed cell could have been the tallest one. For example, with a cached height of
        ' 40, a cell that now measures 30 and a header of 20, the cell is not taller and not below
        ' 20, but it differs by 10, so all cells are measured again. Differences under 0.01 are
        ' ignored.
        If newCell.Presenter.DesiredSize.Height > Me._desiredHeight Then
            Me._desiredHeight = newCell.Presenter.DesiredSize.Height
        ElseIf newCell.Presenter.DesiredSize.Height < Me.MinHeight Then
            Me._desiredHeight = Me.MinHeight
            Me.RecomputeDesiredHeight()
        ElseIf Not Math.Abs(newCell.Presenter.DesiredSize.Height - Me.DesiredHeight) < 0.01 Then
            Me.RecomputeDesiredHeight()
        End If

    End Sub

    Public Function CompareTo(other As Row) As Integer Implements IComparable(Of Row).CompareTo
        ' Every header's Data must be a Cue; rows are ordered by cue number (ID).
        Dim rowA As Zenletix.SpikemarkCore.Cue = DirectCast(Me.Header.Data, Zenletix.SpikemarkCore.Cue)
        Dim rowB As Zenletix.SpikemarkCore.Cue = DirectCast(other.Header.Data, Zenletix.SpikemarkCore.Cue)
        Return rowA.ID.CompareTo(rowB.ID)
    End Function

    ''' <summary>
    ''' Columns are matched by reference identity with ColumnHeaderObject. The first match is
    ''' returned, or Nothing if no cell matches.
    ''' </summary>
    Public Function GetCellByColumn(colData As Object) As IGridCell
        Dim matchingCel As IGridCell = Nothing
        For Each rowCell In Cells
            If rowCell.ColumnHeaderObject Is colData Then
                matchingCel = rowCell
                Exit For
            End If
        Next
        Return matchingCel
    End Function

    ''' <summary>
    ''' This is the cached value from the last recompute; it stays 0 until one of the recompute
    ''' methods has run.
    ''' </summary>
    Public ReadOnly Property DesiredHeight As Double
        Get
            Return Me._desiredHeight
        End Get
    End Property
End Class
End Namespace
