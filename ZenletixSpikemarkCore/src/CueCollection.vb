Imports System.Collections.Specialized
Imports System.ComponentModel
Imports Zenletix.Logging

''' <summary>
''' A collection of cues.
''' </summary>
Public Class CueCollection
    Implements INotifyCollectionChanged, IList(Of Cue), IPersistable

    ''' <summary>
    ''' A cue has been added to the collection.
    ''' </summary>
    ''' <param name="newCue">The cue that was added.</param>
    Public Event CueAdded(newCue As Cue)

    ''' <summary>
    ''' A cue has been removed from the collection.
    ''' </summary>
    ''' <param name="oldCue">The cue that was removed.</param>
    Public Event CueRemoved(oldCue As Cue)

    ''' <summary>
    ''' All cues have been removed from the collection.
    ''' </summary>
    Public Event CueCollectionReset()

    ''' <summary>
    ''' The cues.
    ''' </summary>
    Private _cues As List(Of Cue)

    ''' <summary>
    ''' True if the cue collection is dirty.
    ''' </summary>
    Private _isDirty As Boolean = False

    ''' <inheritdoc/>
    Public Event IsDirtyChanged(sender As IPersistable) Implements IPersistable.IsDirtyChanged

    ''' <inheritdoc/>
    Public Event CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Implements INotifyCollectionChanged.CollectionChanged

    ''' <summary>
    ''' Instantiates a new Cue Collection.
    ''' </summary>
    Public Sub New()
        ' create a collection of cues
        _cues = New List(Of Cue)
    End Sub

    ''' <inheritdoc/>
    Public Property IsDirty As Boolean Implements IPersistable.IsDirty
        Get
            Return _isDirty
        End Get
        Set(value As Boolean)

            ' Events fire only on a real change. Clearing the flag also clears every cue, but
            ' setting it to True leaves the cues untouched.
            If value <> _isDirty Then
                _isDirty = value
                If _isDirty = False Then
                    ' set all cued to not dirty
                    For Each currentCue As Cue In _cues
                        currentCue.IsDirty = False
                    Next
                End If

                RaiseEvent IsDirtyChanged(Me)
            End If
        End Set
    End Property

    ''' <inheritdoc/>
    Public ReadOnly Property Count As Integer Implements ICollection(Of Cue).Count
        Get
            Return _cues.Count
        End Get
    End Property

    ''' <inheritdoc/>
    Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of Cue).IsReadOnly
        Get
            Return False
        End Get
    End Property

    ''' <inheritdoc/>
    Public Property Item(index As Integer) As Cue Implements IList(Of Cue).Item
        Get
            Return _cues.Item(index)
        End Get
        Set(value As Cue)
            Replace(index, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets the eldest cue.
    ''' </summary>
    ''' <returns>The eldest cue, or Nothing if there are no cues.</returns>
    Public Function GetFirst() As Cue
        Return _cues.FirstOrDefault
    End Function

    ''' <summary>
    ''' Gets the newest cue.
    ''' </summary>
    ''' <returns>The newest cue, or Nothing if there are no cues.</returns>
    Public Function GetLast() As Cue
        Return _cues.LastOrDefault
    End Function

    ''' <summary>
    ''' Finds the next valid cue number that could be used.
    ''' </summary>
    ''' <returns>The next valid cue number that could be used.</returns>
    ''' <remarks>Calculates based on the last cue in the list, rounded up to
    ''' the next integer.</remarks>
    Public Function GetNextNewValidID() As Double
        If Count = 0 Then

            Return 1
        Else
            ' The list is kept sorted, so the last cue has the highest number. Example: last cue 5
            ' gives 6, last cue 5.5 gives 7.
            Return Math.Ceiling(Me.GetLast.CueNumber + 1)
        End If
    End Function

    ''' <summary>
    ''' Checks to see if a cue number is valid.
    ''' </summary>
    ''' <param name="value">The cue number to check.</param>
    ''' <returns>True if the cue number is valid, which means it is not
    ''' already in use.</returns>
    Public Function IsValidCueNumber(value As Double) As Boolean
        ' Numbers within Cue.CUE_NUMBER_TOLERANCE of an existing cue count as taken, so near-equal
        ' doubles are treated as duplicates.
        Return _cues.Any(Function(existingCue) existingCue.CueNumber.AreEqual(value, Cue.CUE_NUMBER_TOLERANCE)) = False
    End Function

    ''' <inheritdoc/>
    Public Sub Add(newItem As Cue) Implements ICollection(Of Cue).Add
        InsertOrdered(newItem)
    End Sub

    ''' <summary>
    ''' Adds a cue to the collection, inserting it in order according to its cue number.
    ''' </summary>
    ''' <param name="newCue"></param>
    Public Sub InsertOrdered(newCue As Cue)
        ' A Nothing cue is silently ignored.
        If newCue Is Nothing Then Return
        If IsValidCueNumber(newCue.CueNumber) = False Then

            ' Duplicate numbers are rejected before anything changes, so the list stays free of
            ' them.
            Throw New InvalidOperationException($"Cue number {newCue.CueNumber} is already in use")
        End If

        Insert(GetOrderedIndex(newCue), newCue)

    End Sub

    ''' <inheritdoc/>
    Public Function Remove(item As Cue) As Boolean Implements ICollection(Of Cue).Remove
        Dim index As Integer = _cues.IndexOf(item)
        If index = -1 Then
            Return False
        End If
        RemoveAt(index)
        Return True
    End Function

    ''' <inheritdoc/>
    Public Sub RemoveAt(index As Integer) Implements IList(Of Cue).RemoveAt
        Dim toRemove As Cue = _cues(index)
        ' A loaded or running cue is soft-stopped before it leaves the collection.
        If toRemove.State.IsLoaded Or toRemove.State.IsPartiallyLoaded Or toRemove.State.IsRunning Then
            toRemove.SoftStop()
        End If

        ' Detaching here stops a removed cue from reordering or dirtying this collection later.
        RemoveHandler toRemove.PropertyChanged, AddressOf HandleCuePropertyChanged
        RemoveHandler toRemove.IsDirtyChanged, AddressOf HandleCueIsDirtyChanged

        _cues.RemoveAt(index)
        ' The neighbours of the removed cue must be relinked to point past it.
        ReLinkList(index)
        If index < _cues.Count Then _cues(index).UpdateAllMotorMovementTimes()

        RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(
                              NotifyCollectionChangedAction.Remove,
                              toRemove,
                              index
                              ))

        RaiseEvent CueRemoved(toRemove)
        ActivityLog.LogInfo(Me, $"Removed {toRemove}")
        IsDirty = True
    End Sub

    ''' <inheritdoc/>
    Public Sub Clear() Implements ICollection(Of Cue).Clear
        ActivityLog.LogInfo(Me, "Resetting")
        For Each clearedCue In _cues
            ' As in RemoveAt, a loaded or running cue is soft-stopped before it leaves the collection.
            If clearedCue.State.IsLoaded Or clearedCue.State.IsPartiallyLoaded Or clearedCue.State.IsRunning Then
                clearedCue.SoftStop()
            End If
            RemoveHandler clearedCue.PropertyChanged, AddressOf HandleCuePropertyChanged
            RemoveHandler clearedCue.IsDirtyChanged, AddressOf HandleCueIsDirtyChanged
        Next

        _cues.Clear()

        RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(
                                   NotifyCollectionChangedAction.Reset
                                   ))

        RaiseEvent CueCollectionReset()
        IsDirty = True
    End Sub

    ''' <inheritdoc/>
    Public Function Contains(item As Cue) As Boolean Implements ICollection(Of Cue).Contains
        Return _cues.Contains(item)
    End Function

    ''' <inheritdoc/>
    Public Function IndexOf(item As Cue) As Integer Implements IList(Of Cue).IndexOf
        Return _cues.IndexOf(item)
    End Function

    ''' <inheritdoc/>
    Public Sub CopyTo(array() As Cue, arrayIndex As Integer) Implements ICollection(Of Cue).CopyTo
        _cues.CopyTo(array, arrayIndex)
    End Sub


    ''' <inheritdoc/>
    Public Function GetEnumerator() As IEnumerator(Of Cue) Implements IEnumerable(Of Cue).GetEnumerator
        Return _cues.GetEnumerator()
    End Function

    ''' <inheritdoc/>
    Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _cues.GetEnumerator
    End Function

    ''' <summary>
    ''' Replace the cue at a specified index with a new cue.
    ''' </summary>
    ''' <param name="index">The index to place it at.</param>
    ''' <param name="newItem">The new cue to add.</param>
    Public Sub Replace(index As Integer, newItem As Cue)
        If newItem Is Nothing Then Return

        Dim oldItem As Cue = _cues(index)
        ' As in RemoveAt, a loaded or running cue is soft-stopped before it leaves the collection.
        If oldItem.State.IsLoaded Or oldItem.State.IsPartiallyLoaded Or oldItem.State.IsRunning Then
            oldItem.SoftStop()
        End If
        _cues(index) = newItem
        RemoveHandler oldItem.PropertyChanged, AddressOf HandleCuePropertyChanged
        RemoveHandler oldItem.IsDirtyChanged, AddressOf HandleCueIsDirtyChanged
        ReLinkList(index)
        AddHandler newItem.PropertyChanged, AddressOf HandleCuePropertyChanged
        AddHandler newItem.IsDirtyChanged, AddressOf HandleCueIsDirtyChanged

        RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(
                              NotifyCollectionChangedAction.Replace,
                              newItem,
                              oldItem,
                              index
                              ))
        ActivityLog.LogInfo(Me, $"Replaced {oldItem} with {newItem}")
        IsDirty = True
        newItem.UpdateAllMotorMovementTimes()
        newItem.NextCue.UpdateAllMotorMovementTimes()
    End Sub

    ''' <summary>
    ''' Moves an item to a new position within the collection.
    ''' </summary>
    ''' <param name="index">The index to insert this item at.</param>
    ''' <param name="movingItem">The item to move.</param>
    Public Sub Move(index As Integer, movingItem As Cue)

        If movingItem Is Nothing Then Return
        Dim oldIndex As Integer = _cues.IndexOf(movingItem)
        _cues.Remove(movingItem)
        _cues.Insert(index, movingItem)
        ReLinkList(index)
        For Each movedCue As Cue In _cues
            movedCue.UpdateAllMotorMovementTimes()
        Next


        RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(
                                   NotifyCollectionChangedAction.Move,
                                   movingItem,
                                   index,
                                   oldIndex
                                   ))

        ActivityLog.LogInfo(Me, $"Moved {movingItem} to index {index}")
    End Sub

    ''' <inheritdoc/>
    Public Overrides Function ToString() As String
        Return $"Cue collection of {_cues.Count} cues"
    End Function

    ''' <summary>
    ''' Returns the index just after every cue whose number is equal or lower. Example: cues 1, 2
    ''' and 3 with a new cue 2.5 give 2. An empty list gives 0.
    ''' </summary>
    Private Function GetOrderedIndex(newCue As Cue) As Integer
        Dim index As Integer = 0
        For Each itemCheck As Cue In _cues
            If itemCheck.CueNumber > newCue.CueNumber Then Exit For
            index += 1
        Next
        Return index

    End Function

    ''' <summary>
    ''' Adds a cue to the collection at a specific index.
    ''' </summary>
    ''' <param name="index">The index to add the cue at.</param>
    ''' <param name="newCue">The cue to add.</param>
    Private Sub Insert(index As Integer, newCue As Cue) Implements IList(Of Cue).Insert
        ' Through IList(Of Cue).Insert, callers choose the index directly, without the ordering
        ' and duplicate checks of InsertOrdered.
        If newCue Is Nothing Then Return

        _cues.Insert(index, newCue)
        ' Links are set before handlers and events, so listeners already see the correct
        ' neighbours.
        ReLinkList(index)
        AddHandler newCue.PropertyChanged, AddressOf HandleCuePropertyChanged
        AddHandler newCue.IsDirtyChanged, AddressOf HandleCueIsDirtyChanged

        RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(
                                   NotifyCollectionChangedAction.Add,
                                   newCue,
                                   index
                                   ))
        RaiseEvent CueAdded(newCue)

        ActivityLog.LogInfo(Me, $"Added {newCue}")
        IsDirty = True
        newCue.UpdateAllMotorMovementTimes()
        ' NextCue is never Nothing after relinking. For the last cue it is the cue itself.
        newCue.NextCue.UpdateAllMotorMovementTimes()
    End Sub

    ''' <summary>
    ''' Sets the Is Dirty property to true when an item is dirty.
    ''' </summary>
    ''' <param name="sender"></param>
    Private Sub HandleCueIsDirtyChanged(sender As IPersistable)
        If sender.IsDirty = True Then
            IsDirty = True
        End If
    End Sub

    ''' <summary>
    ''' Reorders the cues if a cue number is changed.
    ''' </summary>
    ''' <param name="sender">The cue that raised the property changed event.</param>
    ''' <param name="e">The property changed event arguments.</param>
    Private Sub HandleCuePropertyChanged(sender As Object, e As PropertyChangedEventArgs)

        ' With only one cue there is nothing to reorder against.
        If e.PropertyName = "CueNumber" AndAlso _cues.Count <> 1 Then
            Dim changedCue As Cue = CType(sender, Cue)
            Dim prevCue As Cue = changedCue.PreviousCue
            Dim nextCue As Cue = changedCue.NextCue

            'remove it from the list
            changedCue.PreviousCue = changedCue
            changedCue.NextCue = changedCue
            prevCue.NextCue = nextCue
            nextCue.PreviousCue = prevCue


            ' Remove and Insert raise the usual remove and add events and mark the collection
            ' dirty. A loaded or running cue is soft-stopped by the removal.
            Remove(changedCue)
            Insert(GetOrderedIndex(changedCue), changedCue)
            ' The former neighbours are recalculated because one of their neighbours changed.
            prevCue.UpdateAllMotorMovementTimes()
            nextCue.UpdateAllMotorMovementTimes()

        End If
    End Sub

    ''' <summary>
    ''' Updates transition pointers both before and after an inserted/removed item.
    ''' </summary>
    ''' <param name="updatedIndex">The index the change processed.</param>
    Private Sub ReLinkList(updatedIndex As Integer)
        ' The whole list is relinked, whatever index is passed. The first cue's PreviousCue and
        ' the last cue's NextCue point to the cue itself. Example: for A, B, C, A.PreviousCue is A
        ' and C.NextCue is C. A single cue links to itself both ways.
        For index As Integer = 0 To _cues.Count - 1
            Dim linkedCue As Cue = _cues(index)

            If index = 0 Then
                'its the first item
                linkedCue.PreviousCue = linkedCue
            Else
                linkedCue.PreviousCue = _cues(index - 1)
            End If

            If index = _cues.Count - 1 Then
                'its the last item
                linkedCue.NextCue = linkedCue

            Else
                linkedCue.NextCue = _cues(index + 1)
            End If
        Next

    End Sub
End Class
