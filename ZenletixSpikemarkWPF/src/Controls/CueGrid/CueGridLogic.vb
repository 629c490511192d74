' Keeps a grid model of a show. Each stagehand gets a column, each cue gets a row, and each
' stagehand-and-cue pair gets a cell: a movement control where the cue moves that stagehand, or an
' empty movement control where it does not. Each cue row also gets a connector for its cue link.
' Setting Show unhooks and tears down the previous show, then hooks the new one and replays its
' stagehands and cues through the same add paths that later collection-change events use. Cells
' are cached three ways (a flat list, per-column lists and per-row lists, keyed by header data),
' so every add or remove has to touch all three. Changes are announced through property-change
' notifications for Rows, Columns, Cells and RowConnectors, and column order and row expansion are
' saved to and loaded from XML.
Imports System.Collections.Specialized
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Movements

Namespace Controls.CueGrid

Public Class CueGridLogic
    Inherits BaseComponent
    Implements ISettings

    Private _show As Show
    Private _rows As New List(Of Row)
    Private _cols As New List(Of Column)
    ''' <summary>
    ''' Per-column cell lists keyed by the column header's Data, which is the stagehand (see
    ''' PopulateMovementCells and RemoveStagehandColumn). The list exists from AddStagehandColumn
    ''' until the column is removed.
    ''' </summary>
    Private _colCells As New Dictionary(Of Object, List(Of IGridCell))
    ''' <summary>
    ''' Per-row cell lists keyed by the row header's Data, which is the cue. AddCueRow creates the
    ''' entry and RemoveCueRow drops it.
    ''' </summary>
    Private _rowCells As New Dictionary(Of Object, List(Of IGridCell))
    ''' <summary>
    ''' Every cell in the grid. Each cell added here must also be added to its entries in _colCells
    ''' and _rowCells, and each removal mirrored there.
    ''' </summary>
    Private _cells As New List(Of IGridCell) 'minor duplication
    ''' <summary>
    ''' One connector per cue. It is an EmptyLinkControl placeholder until a link whose ChildCue is
    ''' that cue arrives; the placeholder is then replaced by a LinkControl.
    ''' </summary>
    Private _rowConnectors As New Dictionary(Of Object, IGridCell)
    ''' <summary>
    ''' Held only to be passed on to each StagehandControl column header.
    ''' </summary>
    Private _selectionManager As ViewModels.IStagehandSelectionManager

    Public Event ColHeaderNeedResize(ByVal sender As Object, ByVal e As EventArgs) 'used to trigger column header currentWidth recomputes from within movement cells
    Public Event RowHeaderNeedResize(ByVal sender As Object, ByVal e As EventArgs) 'used to trigger row header currentHeight recomputes from within movement cells
    Public Event CellsNeedResize(ByVal sender As Object, ByVal e As EventArgs) 'used to trigger cell height changes.

    Public Sub New(ByVal selectionManager As ViewModels.IStagehandSelectionManager)
        _selectionManager = selectionManager
    End Sub

    'Designer<->ViewModel connection
    Public Property Show() As Show
        Get
            Return _show
        End Get
        Set(ByVal value As Show)
            ' Assigning the instance already held does nothing, so handlers are never subscribed
            ' twice and rows are not rebuilt.
            If value IsNot _show Then
                If _show IsNot Nothing Then
                    ' Detaching before the swap stops the old show's events from reaching this
                    ' grid and removes its columns and rows.
                    DetachFromShow(_show)
                End If

                _show = value
                ' Nothing is accepted: the grid is simply left empty after the detach.
                If _show IsNot Nothing Then AttachToShow(_show)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The key must be a cue that has a row; the Dictionary indexer throws KeyNotFoundException
    ''' otherwise. Only the cells change, not the row header, which is why Load sets the header
    ''' separately.
    ''' </summary>
    Public Sub ExpandRow(ByVal rowHeaderData As Object)
        Dim rowCells As List(Of IGridCell) = _rowCells.Item(rowHeaderData)
        For Each cell As IGridCell In rowCells
            cell.IsExpanded = True
        Next
    End Sub

    Public Sub CollapseRow(ByVal rowHeaderData As Object)
        Dim rowCells As List(Of IGridCell) = _rowCells.Item(rowHeaderData)
        For Each cell As IGridCell In rowCells
            cell.IsExpanded = False
        Next
    End Sub

    ''' <summary>
    ''' Cells, both header kinds and the connectors are all set, so the whole grid ends in one
    ''' state. Load calls this before collapsing the rows it saved as collapsed.
    ''' </summary>
    Public Sub ExpandAllCells()
        For Each cell As IGridCell In _cells
            cell.IsExpanded = True
        Next
        For Each colHeader As Column In _cols
            colHeader.Header.IsExpanded = True
        Next
        For Each rowHeader As Row In _rows
            rowHeader.Header.IsExpanded = True
        Next

        For Each rowConnector As IGridCell In _rowConnectors.Values
            rowConnector.IsExpanded = True
        Next
    End Sub

    Public Sub CollapseAllCells()
        For Each cell As IGridCell In _cells
            cell.IsExpanded = False
        Next
        For Each colHeader As Column In _cols
            colHeader.Header.IsExpanded = False
        Next
        For Each rowHeader As Row In _rows
            rowHeader.Header.IsExpanded = False
        Next

        For Each rowConnector As IGridCell In _rowConnectors.Values
            rowConnector.IsExpanded = False
        Next
    End Sub

    ''' <summary>
    ''' The RemoveHandler calls use the same AddressOf targets as AttachToShow, so they match the
    ''' delegates added there. Every stagehand column and cue row is then torn down through the
    ''' normal remove paths.
    ''' </summary>
    Private Sub DetachFromShow(ByVal oldShow As Show)
        'remove stagehands
        RemoveHandler oldShow.Stagehands.CollectionChanged, AddressOf ShowStagehandsChanged
        'remove cues
        RemoveHandler oldShow.Cues.CollectionChanged, AddressOf ShowCuesChanged
        'remove links
        RemoveHandler oldShow.Links.LinkAdded, AddressOf ShowLinkAdded
        RemoveHandler oldShow.Links.LinkRemoved, AddressOf ShowLinkRemoved
        RemoveHandler oldShow.Links.LinkCollectionReset, AddressOf ShowLinkCollectionReset

        For Each sh As Stagehand In oldShow.Stagehands
            StagehandRemoved(sh)
        Next
        For Each cue As Object In oldShow.Cues
            CueRemoved(cue)
        Next
    End Sub

    ''' <summary>
    ''' Subscribes first, then replays existing stagehands and then cues through the same add
    ''' methods the change events call. A pre-filled show is therefore built the same way as one
    ''' filled item by item.
    ''' </summary>
    Private Sub AttachToShow(ByVal newShow As Show)
        'add stagehands
        AddHandler newShow.Stagehands.CollectionChanged, AddressOf ShowStagehandsChanged
        'add cues
        AddHandler newShow.Cues.CollectionChanged, AddressOf ShowCuesChanged
        'add links
        AddHandler newShow.Links.LinkAdded, AddressOf ShowLinkAdded
        AddHandler newShow.Links.LinkRemoved, AddressOf ShowLinkRemoved
        AddHandler newShow.Links.LinkCollectionReset, AddressOf ShowLinkCollectionReset

        For Each sh As Stagehand In newShow.Stagehands
            StagehandAdded(sh)
        Next
        For Each cue As Object In newShow.Cues
            CueAdded(cue)
        Next
    End Sub

    ''' <summary>
    ''' Returns the live list, not a copy, so later sorts and removals are visible to whoever holds
    ''' it.
    ''' </summary>
    Public ReadOnly Property Rows() As List(Of Row)
        Get
            Return _rows
        End Get
    End Property

    Public ReadOnly Property Columns() As List(Of Column)
        Get
            Return _cols
        End Get
    End Property

    Public ReadOnly Property Cells() As List(Of IGridCell)
        Get
            Return _cells
        End Get
    End Property

    ''' <summary>
    ''' Keyed by cue. Values are either placeholders or LinkControls.
    ''' </summary>
    Public ReadOnly Property RowConnectors() As Dictionary(Of Object, IGridCell)
        Get
            Return _rowConnectors
        End Get
    End Property

    ''' <summary>
    ''' The key must be a stagehand that has a column here. The width is recomputed before listeners
    ''' are told to relayout.
    ''' </summary>
    Public Sub ForceColHeaderResize(ByVal columnKey As Object)
        GetColumnByKey(columnKey).RecomputeDesiredWidth()
        RaiseEvent ColHeaderNeedResize(Me, New EventArgs)
    End Sub

    ''' <summary>
    ''' An unknown key skips the recompute, but the resize event is still raised.
    ''' </summary>
    Public Sub ForceRowHeaderResize(ByVal rowKey As Object)
        Dim row As Row = GetRowBykey(rowKey)
        If row IsNot Nothing Then
            row.RecomputeDesiredHeight()
        End If
        RaiseEvent RowHeaderNeedResize(Me, New EventArgs)
    End Sub

    ''' <summary>
    ''' Recomputes every row's height, not just one, before notifying listeners.
    ''' </summary>
    Public Sub ForceCellResize()
        For Each r As Row In _rows
            r.RecomputeDesiredHeight()
        Next

        RaiseEvent CellsNeedResize(Me, New EventArgs)
    End Sub

    ''' <summary>
    ''' One new cell can grow both its row and its column, so both are recomputed against that cell.
    ''' All three events are raised so that the headers and the cells relayout together.
    ''' </summary>
    Public Sub ForceCellResize(ByVal newCell As IGridCell)
        Dim r As Row = GetRowBykey(newCell.RowHeaderObject)
        If r IsNot Nothing Then
            r.RecomputeDesiredHeight(newCell)
        End If

        Dim c As Column = GetColumnByKey(newCell.ColumnHeaderObject)
        If c IsNot Nothing Then
            c.RecomputeDesiredWidth(newCell)
        End If

        RaiseEvent CellsNeedResize(Me, New EventArgs)
        RaiseEvent ColHeaderNeedResize(Me, New EventArgs)
        RaiseEvent RowHeaderNeedResize(Me, New EventArgs)
    End Sub

    ''' <summary>
    ''' Returns the cached list itself. Changes to it alter the grid's cache.
    ''' </summary>
    Public Function GetColumnCells(ByVal col As Column) As List(Of IGridCell)
        Return _colCells(col.Header.Data)
    End Function

    Public Function GetRowCells(ByVal row As Row) As List(Of IGridCell)
        Return _rowCells(row.Header.Data)
    End Function

    'Column header events
    Private Sub AddStagehandColumn(ByVal stagehand As Stagehand)
        ' The header's Data becomes the stagehand, which is the key for the column in _colCells
        ' and in GetColumnByKey.
        Dim c As New Column(Me)
        c.Header = New StagehandControl(stagehand, Me, _selectionManager)

        ' The new index is one past the last list entry's index. For example, columns with indices
        ' 0, 1 and 4 give the new column 5, which places it last after a sort.
        If _cols.Count > 0 Then
            c.Index = _cols.Last.Index + 1
        Else
            c.Index = 0
        End If

        _cols.Add(c)
        ' Registers an empty cell list before PopulateMovementCells adds cells, since that method
        ' reads this entry with the indexer.
        _colCells.Item(c.Header.Data) = New List(Of IGridCell)

        ' The initial width comes from the header alone; cell sizes are added as the cells are
        ' created.
        c.RecomputeDesiredWidth(c.Header)
    End Sub

    Private Sub RemoveStagehandColumn(ByVal stagehand As Stagehand)
        ' Matches by reference on the stagehand, and removes the column, its cache entry and each
        ' of its cells from the flat list and from that cell's row list.
        Dim c As Column = _cols.First(Function(col As Column)
                                          Return col.Header.Data Is stagehand
                                      End Function)
        If c IsNot Nothing Then
            _cols.Remove(c)
            _colCells.Remove(c.Header.Data)

            'remove all cells in this column
            For Each cell As IGridCell In _cells.Where(Function(ByVal cc As IGridCell) _
                                                           cc.ColumnHeaderObject Is c.Header.Data).ToArray
                ' The cells were collected into an array first, so removing them from _cells does
                ' not disturb the enumeration.
                _cells.Remove(cell)
                _rowCells.Item(cell.RowHeaderObject).Remove(cell)
            Next

        End If

        ' Renumbers the remaining columns to 0 to n-1. For example, indices 0, 1, 2, 3 with 1
        ' removed become 0, 2, 3 and then 0, 1, 2.
        ReindexColumns()
    End Sub

    Private Sub ReindexColumns()
        ' Sorts by Column's own ordering, so list position and Index agree after the loop.
        _cols.Sort()
        For i As Integer = 0 To _cols.Count - 1
            _cols.Item(i).Index = i
        Next
    End Sub

    Private Sub PopulateMovementCells(ByVal stagehand As Stagehand)
        ' Reconciles one stagehand column with the movements that use that stagehand. Existing
        ' cells are keyed by their Data, so Data must be unique within the column or ToDictionary
        ' throws. New movements get cells, cells for vanished movements are dropped, and the cues
        ' left over get empty cells.
        Dim colCells As List(Of IGridCell) = _colCells.Item(stagehand) 'The column created earlier. This method widens the column.
        Dim cellFromMovement As Dictionary(Of Object, IGridCell) = colCells.ToDictionary(Function(ByVal c As IGridCell)
                                                                                             Return c.Data
                                                                                         End Function)
        ' Every cue starts as a candidate for an empty cell. Each of the stagehand's movements
        ' drops its cue from the list.
        Dim emptyRows As List(Of Cue) = _show.Cues.ToList
        For Each movement As Movement In GetStagehandMovements(stagehand)
            'do this cue? check if there's a stagehand for it
            If emptyRows.Contains(GetMovementCue(movement)) Then emptyRows.Remove(GetMovementCue(movement))

            'make a cell if necessary
            If Not cellFromMovement.ContainsKey(movement) Then
                ' A movement with no cell yet gets one in all three caches, and is sized
                ' immediately so the row and column grow to fit it.
                Dim cell As New MovementControl(movement, Me)

                _cells.Add(cell)
                _colCells.Item(cell.ColumnHeaderObject).Add(cell)
                _rowCells.Item(cell.RowHeaderObject).Add(cell)

                Me.ForceCellResize(cell)
            End If

        Next

        'delete removed movement cells
        For Each cell As IGridCell In cellFromMovement.Values
            ' A cell whose movement no longer belongs to this stagehand is removed from all three
            ' caches. Its cue goes back to the candidates so the gap is filled with an empty cell.
            If Not GetStagehandMovements(stagehand).Contains(cell.Data) Then
                _cells.Remove(cell)
                _colCells.Item(cell.ColumnHeaderObject).Remove(cell)
                _rowCells.Item(cell.RowHeaderObject).Remove(cell)
                'add a new blank cell
                emptyRows.Add(GetMovementCue(cell.Data))
            End If
        Next

        'create blank cells
        For Each cue As Cue In emptyRows
            ' Each remaining cue becomes an empty cell at the crossing of this stagehand and that
            ' cue.
            Dim cell As New EmptyMovementControl(stagehand, cue, Me)

            _cells.Add(cell)
            _colCells.Item(cell.ColumnHeaderObject).Add(cell)
            _rowCells.Item(cell.RowHeaderObject).Add(cell)
            Me.ForceCellResize(cell)
        Next

    End Sub

    'Used to update the header cache when columns' grouping is changed
    Public Sub RefreshColumnCache(ByVal headerData As Object)
        ' Rebuilds the column's cached list from the flat list, matching ColumnHeaderObject by
        ' reference; the Select passes each cell through unchanged. Any list previously handed out
        ' for this key is replaced, not updated.
        Dim cells As IEnumerable(Of IGridCell) = _cells.Where(Function(ByVal cell As IGridCell) _
                                                                    cell.ColumnHeaderObject Is headerData).Select(Of IGridCell)(Function(ByVal cell As IGridCell) _
                                                                                                                                     cell)
        _colCells.Item(headerData) = cells.ToList
    End Sub
    ''' <summary>
    ''' Same as RefreshColumnCache, but for a row's cached list, matched on RowHeaderObject.
    ''' </summary>
    Public Sub RefreshRowCache(ByVal headerData As Object)
        Dim cells As IEnumerable(Of IGridCell) = _cells.Where(Function(ByVal cell As IGridCell) _
                                                                   cell.RowHeaderObject Is headerData).Select(Of IGridCell)(Function(ByVal cell As IGridCell) _
                                                                                                                                    cell)
        _rowCells.Item(headerData) = cells.ToList
    End Sub

    Private Sub StagehandAdded(ByVal stagehand As Stagehand)
        ' The column must exist first, because PopulateMovementCells reads its entry in _colCells.
        AddStagehandColumn(stagehand)
        PopulateMovementCells(stagehand)
    End Sub

    Private Sub StagehandRemoved(ByVal stagehand As Stagehand)
        RemoveStagehandColumn(stagehand)
    End Sub

    ''' <summary>
    ''' Handles Add, Remove and Reset. Any other action only raises the notifications at the end.
    ''' </summary>
    Private Sub ShowStagehandsChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        If e.Action = NotifyCollectionChangedAction.Add Then
            For Each item As Stagehand In e.NewItems
                StagehandAdded(item)
            Next
        ElseIf e.Action = NotifyCollectionChangedAction.Remove Then
            For Each item As Stagehand In e.OldItems
                StagehandRemoved(item)
            Next
        ElseIf e.Action = NotifyCollectionChangedAction.Reset Then
            ' Reset events carry no OldItems, so the current columns are removed instead. The loop
            ' runs backwards because each removal shrinks _cols. With three columns, i runs 2, 1,
            ' 0, and the column at i is always the last one still present.
            For i As Integer = _cols.Count - 1 To 0 Step -1
                StagehandRemoved(_cols.Item(i).Header.Data)
            Next
        End If

        NotifyPropertyChanged("Columns")
        NotifyPropertyChanged("Cells")
    End Sub

    Private Sub AddCueRow(ByVal cue As Cue)
        ' The header's Data becomes the cue, which is the key for the row in _rowCells,
        ' _rowConnectors and GetRowBykey.
        Dim r As New Row(Me)
        r.Header = New CueControl(cue, Me)

        _rows.Add(r)
        _rows.Sort() 'add sorts the rows by cue id
        ' Registers an empty cell list for the cue before any cells are added to it.
        _rowCells.Item(r.Header.Data) = New List(Of IGridCell)

        r.RecomputeDesiredHeight(r.Header)
    End Sub

    Private Sub RemoveCueRow(ByVal cue As Cue)
        ' Looks up the row by reference. An unknown cue leaves everything untouched.
        Dim r As Row = Nothing
        For Each row As Row In _rows
            If row.Header.Data Is cue Then
                r = row
                Exit For
            End If
        Next

        If r IsNot Nothing Then
            _rows.Remove(r)
            ' Dropping the row's cache entry discards its cell list in one step, so the loop below
            ' only has to clean the flat list and the column lists.
            _rowCells.Remove(r.Header.Data)

            'remove all cells in this row
            Dim cells As List(Of IGridCell) = _cells.Where(Function(ByVal cc As IGridCell)
                                                               Return cc.RowHeaderObject Is r.Header.Data
                                                           End Function).Select(Of IGridCell)(Function(ByVal cell As IGridCell)
                                                                                                  Return cell
                                                                                              End Function).ToList
            ' The cells were copied into a list first, so removing them from _cells while looping
            ' over it is allowed.
            For Each cell As IGridCell In cells
                _cells.Remove(cell)
                _colCells.Item(cell.ColumnHeaderObject).Remove(cell)
            Next
        End If
    End Sub

    Private Sub PopulateCueMovementCells(ByVal cue As Cue)
        ' The row for the cue must already exist. Cells are matched by Data as in
        ' PopulateMovementCells, with stagehands in place of cues as the candidates for empty
        ' cells.
        Dim rowCells As List(Of IGridCell) = _rowCells.Item(cue)
        Dim cellFromMovement As Dictionary(Of Object, IGridCell) = rowCells.ToDictionary(Function(ByVal c As IGridCell)
                                                                                             Return c.Data
                                                                                         End Function)
        ' Mirror of PopulateMovementCells. Every stagehand starts as a candidate for an empty
        ' cell, and each of the cue's movements drops its Stagehand.
        Dim emptyCols As List(Of Stagehand) = _show.Stagehands.ToList

        For Each cueMovement As Movement In cue.GetFinalMovements().Values
            'only add the cell if there's no cell in the row for the movement,
            'remove the stagehand from the list if this movement is using it

            Dim sh As Stagehand = cueMovement.Stagehand
            ' A stagehand that this cue moves needs no empty cell in the row.
            If emptyCols.Contains(sh) Then emptyCols.Remove(sh)

            If Not cellFromMovement.ContainsKey(cueMovement) Then
                Dim cell As New MovementControl(cueMovement, Me)

                _cells.Add(cell)
                _colCells.Item(cell.ColumnHeaderObject).Add(cell)
                _rowCells.Item(cell.RowHeaderObject).Add(cell)

                Me.ForceCellResize(cell)
            End If
        Next

        'delete removed movement cells
        For Each cell As IGridCell In cellFromMovement.Values
            ' A cell whose movement is no longer among the cue's final movements is dropped, and
            ' its stagehand returns to the candidates. The DirectCast requires every cell reaching
            ' this branch to hold a Movement.
            If Not cue.GetFinalMovements().Values.Contains(cell.Data) Then
                _cells.Remove(cell)
                _colCells.Item(cell.ColumnHeaderObject).Remove(cell)
                _rowCells.Item(cell.RowHeaderObject).Remove(cell)

                'add a new empty cell
                emptyCols.Add(DirectCast(cell.Data, Movement).Stagehand)
            End If
        Next

        'add empty movement cells
        For Each stagehand As Stagehand In emptyCols
            ' Each remaining stagehand becomes an empty cell at the crossing of that stagehand and
            ' this cue.
            Dim cell As New EmptyMovementControl(stagehand, cue, Me)

            _cells.Add(cell)
            _colCells.Item(cell.ColumnHeaderObject).Add(cell)
            _rowCells.Item(cell.RowHeaderObject).Add(cell)

            Me.ForceCellResize(cell)
        Next
    End Sub

    'Row header events
    Private Sub CueAdded(ByVal cue As Cue)
        ' The row and its cells come first, then the connector placeholder, then any existing
        ' links for this cue, and last the subscriptions that CueRemoved later undoes.
        AddCueRow(cue)
        PopulateCueMovementCells(cue)

        'Annoying hack: The Row object needs the ConnectorColumn to be populated,
        'but we don't have one so we're adding an EmptyLinkControl here, and then
        'adding real links when the link events fire.

        _rowConnectors.Item(cue) = New EmptyLinkControl(cue, Me)

        'play catchup on links for newly added deserialized cues.
        For Each cl As CueLinks.BaseCueLink In Show.Instance.Links.ToList
            ' Only links whose child is this cue matter; each one replaces the placeholder with a
            ' LinkControl.
            If cl.ChildCue Is cue Then
                LinkAdded(cl)
            End If
        Next

        ' These handlers route later trigger changes and cue-number changes to RefreshCueRow and
        ' to row sorting.
        AddHandler cue.Children.CollectionChanged, AddressOf CueMovementsChanged
        AddHandler cue.PropertyChanged, AddressOf CueChanged
    End Sub

    'Connector control events
    Private Sub LinkAdded(ByVal link As CueLinks.BaseCueLink)
        ' Replaces whatever connector the child cue had. If several links share a child cue, the
        ' last one processed wins.
        Dim connector As New LinkControl(link, Me)
        _rowConnectors.Remove(link.ChildCue)
        _rowConnectors.Item(link.ChildCue) = connector
    End Sub

    Private Sub CueRemoved(ByVal cue As Cue)
        ' Unsubscribes before the row is removed, so no event for this cue can rebuild a row that
        ' is being torn down.
        RemoveHandler cue.Children.CollectionChanged, AddressOf CueMovementsChanged
        RemoveHandler cue.PropertyChanged, AddressOf CueChanged
        RemoveCueRow(cue)

        ' Only a placeholder is removed here. A LinkControl entry remains until ShowLinkRemoved or
        ' ShowLinkCollectionReset replaces it.
        If _rowConnectors.ContainsKey(cue) AndAlso TypeOf _rowConnectors.Item(cue) Is EmptyLinkControl Then
            _rowConnectors.Remove(cue)
        End If
    End Sub

    Private Sub ShowCuesChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        ' Same pattern as ShowStagehandsChanged. On Reset the rows are walked backwards because
        ' each CueRemoved shrinks _rows.
        If e.Action = NotifyCollectionChangedAction.Add Then
            For Each item As Cue In e.NewItems
                CueAdded(item)
            Next
        ElseIf e.Action = NotifyCollectionChangedAction.Remove Then
            For Each item As Cue In e.OldItems
                CueRemoved(item)
            Next
        ElseIf e.Action = NotifyCollectionChangedAction.Reset Then
            For i As Integer = _rows.Count - 1 To 0 Step -1
                CueRemoved(_rows(i).Header.Data)
            Next
        End If

        NotifyPropertyChanged("Rows")
        NotifyPropertyChanged("Cells")
        NotifyPropertyChanged("RowConnectors")
    End Sub

    ''' <summary>
    ''' Linear scan by reference on the header's Data; returns Nothing when no column matches.
    ''' </summary>
    Private Function GetColumnByKey(ByVal colData As Object) As Column
        For Each c As Column In _cols
            If c.Header.Data Is colData Then
                Return c
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first row whose header Data is the given object, or Nothing. The leading Select
    ''' passes each row through unchanged.
    ''' </summary>
    Public Function GetRowBykey(ByVal rowData As Object) As Row
        Dim rows As IEnumerable(Of Row) = _rows.Select(Of Row)(Function(ByVal r As Row)
                                                                   Return r
                                                               End Function).Where(Function(ByVal r As Row)
                                                                                       Return r.Header.Data Is rowData
                                                                                   End Function)
        If rows.Count > 0 Then
            Return rows.First
        Else
            Return Nothing
        End If
    End Function

    'column menu
    Private Sub ColumnOrderChanged()
        ' Re-sorts after Index values were swapped or loaded, so the list order matches the new
        ' indices before views relayout.
        _cols.Sort()
        NotifyPropertyChanged("Columns")
        NotifyPropertyChanged("Cells")
    End Sub

    ''' <summary>
    ''' Sorting first makes the list position match Index. The column then swaps Index values with
    ''' its left neighbour. For example, with indices 0, 1, 2, moving the third column gives it 1
    ''' and the neighbour 2, and the re-sort puts them in that order. A column at position 0, or one
    ''' not in the list, does nothing.
    ''' </summary>
    Public Sub MoveColumnLeft(ByVal rightCol As Column)
        _cols.Sort()

        Dim index As Integer = _cols.IndexOf(rightCol)

        If index >= 1 Then
            Dim leftCol As Column = _cols.ElementAt(index - 1)
            Dim rightI As Double = rightCol.Index
            rightCol.Index = leftCol.Index
            leftCol.Index = rightI

            ColumnOrderChanged()
        End If
    End Sub

    ''' <summary>
    ''' Mirror of MoveColumnLeft. The last column, or a column not in the list (IndexOf gives -1),
    ''' is left as it is.
    ''' </summary>
    Public Sub MoveColumnRight(ByVal leftCol As Column)
        _cols.Sort()

        Dim index As Integer = _cols.IndexOf(leftCol)

        If Not (index = _cols.Count - 1 Or index < 0) Then
            Dim rightCol As Column = _cols.ElementAt(index + 1)
            Dim leftI As Double = leftCol.Index
            leftCol.Index = rightCol.Index
            rightCol.Index = leftI

            ColumnOrderChanged()
        End If
    End Sub

    'cues/cue movements/movements
    Private Sub CueChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' Only a cue number change re-sorts the rows. Other property changes leave order alone.
        If e.PropertyName.Equals("CueNumber") Then
            _rows.Sort()
            NotifyPropertyChanged("Rows")
            NotifyPropertyChanged("Cells")
        End If
    End Sub

    Private Sub CueMovementsChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs) 'fired when a playback trigger is added to or removed from a cue
        ' A cue's children are its playback triggers, which hold its movements, so the row of the
        ' cue whose children changed is rebuilt.
        Dim changedCue As Cue = _show.Cues.FirstOrDefault(Function(c As Cue) c.Children Is sender)
        ' The sender is the Children collection itself, so the cue is found by reference. An event
        ' from a collection that no cue in the show owns is ignored.
        If changedCue IsNot Nothing Then
            RefreshCueRow(changedCue)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds a cue's row from its movements after they changed.
    ''' </summary>
    Public Sub RefreshCueRow(ByVal cue As Cue)
        ' A full rebuild. AddCueRow creates a fresh header and re-sorts the rows, and
        ' PopulateCueMovementCells recreates every cell. The connector and the cue's event
        ' handlers are left as they are.
        RemoveCueRow(cue)
        AddCueRow(cue)
        PopulateCueMovementCells(cue)

        NotifyPropertyChanged("Rows")
        NotifyPropertyChanged("Cells")
    End Sub

    ''' <summary>
    ''' The cue a movement belongs to, which is its row.
    ''' </summary>
    Public Shared Function GetMovementCue(ByVal movement As Movement) As Cue
        Return movement.GetExecutorOfType(Of Cue)(movement)
    End Function

    ''' <summary>
    ''' The movements a stagehand column shows: its movement in each cue that moves it.
    ''' </summary>
    Private Function GetStagehandMovements(ByVal stagehand As Stagehand) As List(Of Movement)
        ' Flattens every cue's final movements and keeps those whose Stagehand is this one by
        ' reference. A new list is built on each call.
        Return _show.Cues.SelectMany(Function(c As Cue) c.GetFinalMovements().Values).Where(Function(m As Movement) m.Stagehand Is stagehand).ToList
    End Function


    'show events
    Private Sub ShowLinkAdded(ByVal link As CueLinks.BaseCueLink)
        ' The connector is swapped, then bindings on RowConnectors are told to refresh.
        LinkAdded(link)
        NotifyPropertyChanged("RowConnectors")
    End Sub
    Private Sub ShowLinkRemoved(ByVal link As CueLinks.BaseCueLink)
        ' The child cue's connector goes back to a placeholder, whether or not other links still
        ' name that cue.
        _rowConnectors.Remove(link.ChildCue)
        _rowConnectors.Item(link.ChildCue) = New EmptyLinkControl(link.ChildCue, Me)
        NotifyPropertyChanged("RowConnectors")
    End Sub
    Private Sub ShowLinkCollectionReset()
        ' Every link is gone, so each cue row gets its placeholder back.
        _rowConnectors.Clear()
        ' Rebuilds the connector keys from the current rows, so there is one placeholder per row.
        ' For example, three rows give three placeholders.
        For Each r As Row In _rows
            _rowConnectors.Item(r.Header.Data) = New EmptyLinkControl(r.Header.Data, Me)
        Next
        NotifyPropertyChanged("RowConnectors")
    End Sub

    'Load
    Public Sub Load(ByVal doc As Xml.Linq.XDocument) Implements ISettings.Load
        'load headers into correct order.
        Dim colHeaders As IEnumerable(Of Xml.Linq.XElement) = doc.Descendants(Xml.Linq.XName.Get("column"))

        ' Reads the layout Save writes. Each column element has stagehand (a GUID) and index
        ' children, and each row element has header (a cue ID) and is_expanded children. The parse
        ' targets are reused across iterations.
        Dim guidVar As Guid
        Dim indexVar As Double
        For Each col As Xml.Linq.XElement In colHeaders
            XMLHelper.ParseGUID(guidVar, col.Elements(Xml.Linq.XName.Get("stagehand")).Value)
            XMLHelper.ParseDouble(indexVar, col.Elements(Xml.Linq.XName.Get("index")).Value)

            ' The column whose stagehand matches the GUID takes the saved Index. A stagehand with
            ' no column in the grid is skipped. The list is re-sorted once at the end.
            Dim stagehand As Stagehand = Show.Instance.Stagehands.GetById(guidVar)
            Dim column As Column = GetColumnByKey(stagehand)
            If column IsNot Nothing Then column.Index = indexVar
        Next

        'expand all cells, then collapse cells by IsExpanded state.
        ExpandAllCells()

        ' After ExpandAllCells, any row that is missing from the document or saved as expanded
        ' stays expanded; only rows saved with is_expanded false are collapsed. For example, rows
        ' for cues 1 (expanded) and 2 (collapsed) end with only cue 2 collapsed.
        Dim rowElems As IEnumerable(Of Xml.Linq.XElement) = doc.Descendants(Xml.Linq.XName.Get("row"))
        Dim rowNumVar As Double
        Dim isExpandedVar As Boolean
        For Each row As Xml.Linq.XElement In rowElems
            XMLHelper.ParseDouble(rowNumVar, row.Elements(Xml.Linq.XName.Get("header")).Value)
            XMLHelper.ParseBoolean(isExpandedVar, row.Elements(Xml.Linq.XName.Get("is_expanded")).Value)

            If Not isExpandedVar Then
                ' The cue is matched by comparing its ID with the parsed Double header value.
                Dim cue As Cue = Show.Instance.Cues.FirstOrDefault(Function(c As Cue) c.ID = rowNumVar)
                If cue IsNot Nothing Then
                    'use directly, because it's already expanded
                    GetRowBykey(cue).Header.IsExpanded = False
                    ' CollapseRow changes only the cells, which is why the header was collapsed on
                    ' its own above.
                    CollapseRow(cue)
                End If
            End If
        Next

        ' A single sort applies all the loaded Index values at once.
        ColumnOrderChanged()
    End Sub

    'Save
    Public Sub Save(ByVal writer As System.Xml.XmlWriter) Implements ISettings.Save
        'Save column index in order of Columns list.
        For Each c As Column In Columns
            ' Columns are written in list order, but Load restores the order from the saved Index
            ' values, not from the order of the elements.
            writer.WriteStartElement("column")

            writer.WriteStartElement("stagehand")
            ' Requires each column header's Data to be a Stagehand, which holds for columns made
            ' by AddStagehandColumn.
            writer.WriteValue(DirectCast(c.Header.Data, Stagehand).ID.ToString)
            writer.WriteEndElement()

            writer.WriteStartElement("index")
            writer.WriteValue(c.Index)
            writer.WriteEndElement()

            writer.WriteEndElement()
        Next


        ' Only the row header's expanded flag is stored. On load, the cells follow it through
        ' CollapseRow.
        For Each r As Row In Rows
            writer.WriteStartElement("row")

            writer.WriteStartElement("header")
            writer.WriteValue(DirectCast(r.Header.Data, Cue).ID)
            writer.WriteEndElement()

            writer.WriteStartElement("is_expanded")
            writer.WriteValue(r.Header.IsExpanded)
            writer.WriteEndElement()

            writer.WriteEndElement()
        Next
    End Sub
End Class
End Namespace
