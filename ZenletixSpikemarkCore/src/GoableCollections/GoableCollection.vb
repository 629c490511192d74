Imports System.Collections.Specialized
Imports Zenletix.SpikemarkCore.Triggers

Namespace GoableCollections

''' <summary>
''' A collection of goables.
''' </summary>
Public Class GoableCollection
    Implements IList(Of IGoable), IGoableCollection

    ''' <summary>
    ''' The goables in the collection.
    ''' </summary>
    Private _goables As List(Of IGoable)

    ''' <summary>
    ''' The types allowed in this collection.
    ''' </summary>
    Private ReadOnly _allowedTypes As New List(Of Type)

    ''' <summary>
    ''' Instantiates a new goable collection.
    ''' </summary>
    ''' <param name="allowedTypes">A list of types that the collection will accept.  
    ''' Types inheriting from allowed types will also be accepted.</param>
    Public Sub New(ParamArray allowedTypes() As Type)
        ' create a collection of goables

        For Each allowedType In allowedTypes
            ' Matching uses IsAssignableFrom, so derived types and interface types work. With no
            ' allowed types, every goable is rejected.
            _allowedTypes.Add(allowedType)
        Next
        _goables = New List(Of IGoable)
        ' This sets the auto-property backing field. The collection always reports itself
        ' writable.
        _IsReadOnly = False
        IsGroupingEnforced = True


    End Sub

    ''' <summary>
    ''' Gets or sets whether grouping is enforced.
    ''' </summary>
    ''' <remarks>Defaults to true.</remarks>
    Public Property IsGroupingEnforced As Boolean

    ''' <inheritdoc/>
    Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of IGoable).IsReadOnly


    ''' <summary>
    ''' The types allowed in this Goable Collection.  Types inheriting
    ''' from allowed types will also be allowed.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property AllowedTypes As List(Of Type) Implements IGoableCollection.AllowedTypes
        Get
            Return _allowedTypes
        End Get
    End Property


    ''' <inheritdoc/>
    Public Event CollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Implements System.Collections.Specialized.INotifyCollectionChanged.CollectionChanged


    ''' <inheritdoc/>
    Public ReadOnly Property Count As Integer Implements ICollection(Of IGoable).Count
        Get
            Return _goables.Count
        End Get
    End Property

    ''' <inheritdoc/>
    Public Property Item(index As Integer) As IGoable Implements IList(Of IGoable).Item
        Get
            Return _goables.Item(index)
        End Get
        Set(value As IGoable)
            Replace(index, value)
        End Set
    End Property

    ''' <summary>
    ''' Checks to see if a goable goable is allowed to be added to the collection.
    ''' </summary>
    ''' <param name="goable">The goable to check.</param>
    ''' <returns>True if the goable is allowed, false if it is not.</returns>
    Public Function IsGoableAllowed(goable As IGoable) As Boolean Implements IGoableCollection.IsGoableAllowed
        Dim goableType As Type = goable.GetType
        Return _allowedTypes.Any(Function(allowedType) allowedType.IsAssignableFrom(goableType))

    End Function

    ''' <summary>
    ''' Adds a new goable to the end of the collection.
    ''' </summary>
    ''' <param name="newItem">The goable to add.</param>
    ''' <exception cref="ArgumentException"></exception>
    Public Sub Add(newItem As IGoable) Implements ICollection(Of IGoable).Add
        ' Adding goes through Insert, so with grouping enforced the end position can still be
        ' moved to keep groups together.
        Me.Insert(Me.Count, newItem)

    End Sub

    ''' <summary>
    ''' Adds a new goable to the collection at a specified index.
    ''' </summary>
    ''' <param name="index">The new goable will be placed at this index.</param>
    ''' <param name="newItem">The goable to add.</param>
    Public Overridable Sub Insert(index As Integer, newItem As IGoable) Implements IList(Of IGoable).Insert

        If newItem Is Nothing Then Return
        If IsGoableAllowed(newItem) = False Then
            Throw New ArgumentException("Type not allowed")

        End If

        ' Checks for this exact instance. The loop below checks each existing item's own rule.
        If _goables.Contains(newItem) Then
            Throw New ArgumentException("Item already exists")
        End If

        ' Any existing item whose UniquenessCheck returns False blocks the insert. A snapshot copy
        ' is iterated.
        For Each itemCheck In _goables.ToList
            If itemCheck.UniquenessCheck(newItem) = False Then
                Throw New ArgumentException("Item already exists")
            End If
        Next

        'get the existing item if there is one
        Dim itemExists As Boolean = False
        Dim currentItemAtIndex As Object = Nothing
        ' The item at the requested index is remembered so a Move event can be raised for it after
        ' the insert.
        If index < _goables.Count Then
            itemExists = True
            currentItemAtIndex = _goables.Item(index)
        End If

        ' Items sharing a GroupingOrder stay contiguous. A requested index is kept when it is at
        ' the front of, or directly after, the item's own group. Otherwise the item snaps to the
        ' nearer end of its group. A new group goes after all lower or equal orders.
        If IsGroupingEnforced Then
            If index = 0 And _goables.Count = 0 Then

                'first one is in
                index = 0

            ElseIf index = 0 AndAlso _goables.Item(index).GroupingOrder = newItem.GroupingOrder Then

                ' placing this one before the one it was dropped on
                index = 0

            ElseIf index > 0 AndAlso _goables.Item(index - 1).GroupingOrder = newItem.GroupingOrder Then

                index = index

            Else
                If _goables.Select(Function(goable) goable.GroupingOrder).Distinct().ToList.Contains(newItem.GroupingOrder) Then
                    'it exists somewhere else 

                    Dim indexEndOfGrouping As Integer = GetIndexOfEndOfGrouping(newItem)
                    Dim IndexStartOfGrouping As Integer = GetIndexOfStartOfGrouping(newItem)
                    ' Example: the group fills indices 3 to 5. A request for 1 gives distances 2
                    ' and 4, so the item goes to 3. A request for 7 gives 4 and 2, so it goes to
                    ' 6. Ties go to the end.
                    Dim distanceToInsertStart As Integer = Math.Abs(index - IndexStartOfGrouping)
                    Dim distanceToInsertEnd As Integer = Math.Abs(indexEndOfGrouping - index)

                    ' which is the closest end?


                    If distanceToInsertStart < distanceToInsertEnd Then
                        index = IndexStartOfGrouping
                    Else
                        index = indexEndOfGrouping + 1
                    End If
                Else
                    ' it doesn't exist in a grouping yet.
                    Dim newIndex As Integer = 0
                    ' Example: existing orders 1, 1, 3 with a new order of 2 give index 2.
                    Do While newIndex < _goables.Count AndAlso _goables.Item(newIndex).GroupingOrder <= newItem.GroupingOrder
                        newIndex += 1

                    Loop
                    index = newIndex

                End If

                ' The index may have changed, so the displaced item is taken again from the final
                ' position.
                If index < _goables.Count Then
                    itemExists = True
                    currentItemAtIndex = _goables.Item(index)
                Else
                    itemExists = False
                    currentItemAtIndex = Nothing
                End If

            End If
        End If

        'put the new item in the list
        _goables.Insert(index, newItem)

        RaiseEvent CollectionChanged(
               Me,
               New NotifyCollectionChangedEventArgs(
               NotifyCollectionChangedAction.Add,
               newItem,
               index))

        'if there was an item at the new position, it's been moved and we should raise an event
        If itemExists = True Then
            ' Reports the item pushed from index to index plus one.
            RaiseEvent CollectionChanged(
               Me,
               New NotifyCollectionChangedEventArgs(
               NotifyCollectionChangedAction.Move,
               currentItemAtIndex,
               index + 1,
               index))

        End If


    End Sub

    ''' <summary>
    ''' Returns Count when no item matches. It is called only when the group exists.
    ''' </summary>
    Private Function GetIndexOfStartOfGrouping(newItem As IGoable) As Integer
        Dim index As Integer = 0
        Do While index < _goables.Count AndAlso _goables.Item(index).GroupingOrder <> newItem.GroupingOrder
            index += 1
        Loop
        Return index

    End Function

    Private Function GetIndexOfEndOfGrouping(newItem As IGoable) As Integer
        Dim index = _goables.Count - 1
        ' Stops at 0, so with no match it returns 0. It is called only when the group exists.
        Do While index > 0 AndAlso _goables.Item(index).GroupingOrder <> newItem.GroupingOrder
            index -= 1
        Loop
        Return index
    End Function

    ''' <summary>
    ''' Moves an item to a new position within the collection.
    ''' </summary>
    ''' <param name="index">The index to insert this item at.</param>
    ''' <param name="movingItem">The item to move.</param>
    Public Sub Move(index As Integer, movingItem As IGoable)

        If movingItem Is Nothing Then Return
        If IsGoableAllowed(movingItem) = False Then
            Throw New ArgumentException("Type not allowed")

        End If

        ' The index applies to the list after removal, and Insert may still relocate the item
        ' under the grouping rules. Removal soft-stops a loaded or running item.
        Remove(movingItem)
        Insert(index, movingItem)

    End Sub

    ''' <inheritdoc/>
    Public Function Remove(oldItem As IGoable) As Boolean Implements ICollection(Of IGoable).Remove
        If oldItem Is Nothing Then
            Return False
        End If
        Dim index As Integer = _goables.IndexOf(oldItem)
        If index = -1 Then
            Return False
        End If
        Me.RemoveAt(index)
        Return True
    End Function

    ''' <inheritdoc/>
    Public Overridable Sub RemoveAt(index As Integer) Implements IList(Of IGoable).RemoveAt
        Dim oldItem As IGoable = _goables(index)

        ' Loaded or running items are soft-stopped before they leave the collection.
        If oldItem.State.IsLoaded Or oldItem.State.IsPartiallyLoaded Or oldItem.State.IsRunning Then
            oldItem.SoftStop()
        End If
        _goables.RemoveAt(index)

        RaiseEvent CollectionChanged(
               Me,
               New NotifyCollectionChangedEventArgs(
               NotifyCollectionChangedAction.Remove,
               oldItem,
               index))

    End Sub

    ''' <summary>
    ''' Replaces the item at an index with a new item.
    ''' </summary>
    ''' <param name="index">The index of the goable to replace.</param>
    ''' <param name="newItem">The new goable.</param>
    Public Sub Replace(index As Integer, newItem As IGoable)
        If newItem Is Nothing Then Return
        If IsGoableAllowed(newItem) = False Then
            Throw New ArgumentException("Type not allowed")
        End If

        Dim movingItem As IGoable = _goables(index)
        If newItem IsNot movingItem Then
            For Each itemCheck In _goables.ToList
                If itemCheck IsNot movingItem AndAlso (itemCheck Is newItem OrElse itemCheck.UniquenessCheck(newItem) = False) Then
                    Throw New ArgumentException("Item already exists")
                End If
            Next
        End If
        _goables(index) = newItem
        RaiseEvent CollectionChanged(
               Me,
               New NotifyCollectionChangedEventArgs(
               NotifyCollectionChangedAction.Replace,
               newItem,
               movingItem,
               index))

    End Sub

    ''' <inheritdoc/>
    Public Overridable Sub Clear() Implements ICollection(Of IGoable).Clear
        _goables.Clear()
        RaiseEvent CollectionChanged(
               Me,
               New NotifyCollectionChangedEventArgs(
               NotifyCollectionChangedAction.Reset
                ))

    End Sub

    ''' <inheritdoc/>
    Public Function Contains(goable As IGoable) As Boolean Implements ICollection(Of IGoable).Contains
        Return _goables.Contains(goable)
    End Function

    ''' <inheritdoc/>
    Public Sub CopyTo(array() As IGoable, arrayIndex As Integer) Implements ICollection(Of IGoable).CopyTo
        _goables.CopyTo(array, arrayIndex)
    End Sub

    ''' <inheritdoc/>
    Public Function IndexOf(goable As IGoable) As Integer Implements IList(Of IGoable).IndexOf
        Return _goables.IndexOf(goable)
    End Function

    ''' <inheritdoc/>
    Public Function GetEnumeratorOfGoable() As IEnumerator(Of IGoable) Implements IEnumerable(Of IGoable).GetEnumerator
        Return _goables.GetEnumerator()
    End Function

    ''' <inheritdoc/>
    Public Function GetEnumerator() As IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return _goables.GetEnumerator
    End Function

End Class
End Namespace
