' Keeps movements in two views at once: the list _moves in index order, which drives enumeration,
' IList access and CollectionChanged notifications, and a doubly linked chain through each
' movement's Previous and Next_ ordered by ID, whose cached head and tail link to themselves at
' the open ends. Insert and Remove update both views and then raise CollectionChanged,
' MovementAdded or MovementRemoved, and IsDirty in that order, while a member's IsDirtyChanged is
' forwarded as IsDirty. The navigation methods walk the chain, so it must stay ID-ordered, and
' Sort brings the list into the same order and rebuilds every link.
Imports Zenletix.SpikemarkCore.Persistence.V2.Models
Imports System.Collections.Specialized
Imports Zenletix.Logging

Public Class MovementCollection
	Implements IMovementList
	Implements INotifyCollectionChanged
	Implements IList(Of OldMovement)

	Public Event MovementAdded(m As OldMovement)
	Public Event MovementRemoved(m As OldMovement)
	Public Event MovementCollectionReset()
	''' <summary>
	''' Raised by Insert, Remove, Clear and forwarded child changes, but not by Sort or MoveItem.
	''' </summary>
	Public Event IsDirty()
	Public Event CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Implements INotifyCollectionChanged.CollectionChanged

	''' <summary>
	''' Head and tail of the ID-ordered chain; both are Nothing while the collection is empty.
	''' </summary>
	Private _firstOldMovement As OldMovement = Nothing
	Private _lastOldMovement As OldMovement = Nothing
	''' <summary>
	''' Index order here can differ from ID order until Sort runs.
	''' </summary>
	Protected ReadOnly _moves As New List(Of OldMovement)

	Private _IsReadOnly As Boolean
	Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of OldMovement).IsReadOnly
		Get
			Return _IsReadOnly
		End Get
	End Property

	Public ReadOnly Property Count As Integer Implements ICollection(Of OldMovement).Count
		Get
			Return _moves.Count
		End Get
	End Property

	Default Public Property Item(index As Integer) As OldMovement Implements IList(Of OldMovement).Item
		Get
			Return _moves.Item(index)
		End Get
		Set(Value As OldMovement)
			Dim old As OldMovement = _moves.Item(index)
			' The slot being replaced is skipped, so a value reusing the old item's ID is
			' accepted; IDs within 0.0001 count as equal, as in HasKey.
			If _moves.Any(Function(x) x IsNot old AndAlso Math.Abs(x.ID - Value.ID) < 0.0001) Then
				Throw New InvalidOperationException("Duplicate movement ID not allowed")
			End If
			' Going through RemoveAt and Insert unlinks, relinks and swaps handlers, so observers
			' see a Remove followed by an Add rather than a Replace.
			Me.RemoveAt(index)
			Me.Insert(index, Value)
		End Set
	End Property

	''' <summary>
	''' The chain places a movement by ID whatever its list position, so appending is enough.
	''' </summary>
	Public Overridable Sub InsertOrdered(m As OldMovement)
		Add(m)
	End Sub

	Public Overridable Sub Add(m As OldMovement) Implements ICollection(Of OldMovement).Add
		Insert(_moves.Count, m)
	End Sub

	Public Sub Insert(index As Integer, m As OldMovement) Implements IList(Of OldMovement).Insert
		' The check runs before any change, so a rejected movement leaves the list and chain
		' untouched; index sets only the list position.
		If Me.HasKey(m.ID) Then
			Throw New InvalidOperationException("Duplicate movement ID not allowed")
		End If
		_moves.Insert(index, m)
		' A lone movement forms a chain whose Previous and Next_ both point to itself.
		If (Count = 1) Then
			m.Previous = m
			m.Next_ = m
			_firstOldMovement = m
			_lastOldMovement = m
		Else
			Me.InsertMovement(m)
		End If

		' The same handler is detached again in Remove and Clear.
		AddHandler m.IsDirtyChanged, AddressOf HandleDirtyChildren
		ActivityLog.LogInfo(Me, String.Format("Added {0}", m))

		RaiseEvent CollectionChanged(m, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, m))
		RaiseEvent MovementAdded(m)
		RaiseEvent IsDirty()
	End Sub

	Private Sub HandleDirtyChildren(sender As IPersistable)
		RaiseEvent IsDirty()
	End Sub

	''' <summary>
	''' Only called when the chain already holds another movement, since Insert handles the
	''' single-item case itself.
	''' </summary>
	Protected Sub InsertMovement(newOldMovement As OldMovement)
		' Are we replacing the _firstOldMovement?
		If newOldMovement Is Me.GetFirstMovement Then
			' A movement that is already an end is unlinked first, so the comparisons below use
			' the remaining ends.
			_firstOldMovement = newOldMovement.Next_
			_firstOldMovement.Previous = _firstOldMovement
		End If

		' Are we replacing the _LastMovement?
		If newOldMovement Is Me.GetLastMovement Then
			_lastOldMovement = newOldMovement.Previous
			_lastOldMovement.Next_ = _lastOldMovement
		End If

		' Assume now that we are not replacing the _firstOldMovement or the _LastMovement
		' Are we adding a movement before the current first?
		Dim m As OldMovement = Me.GetFirstMovement
		' With a chain of IDs 3 and 5, inserting ID 1 makes it the new head, linked to itself as
		' Previous.
		If newOldMovement.ID < m.ID Then
			_firstOldMovement = newOldMovement
			m.Previous = newOldMovement
			newOldMovement.Previous = newOldMovement
			newOldMovement.Next_ = m
			Return
		End If

		' Are we adding a movement after the current Last movement?
		m = Me.GetLastMovement
		If newOldMovement.ID > m.ID Then
			_lastOldMovement = newOldMovement
			m.Next_ = newOldMovement
			newOldMovement.Previous = m
			newOldMovement.Next_ = newOldMovement
			Return
		End If

		' The movement being added is sandwiched somewhere between the Movenents.
		' Spin through the Movements until we find the correct one
		m = Me.GetFirstMovement
		' With IDs 1, 3 and 5, inserting 4 passes 3, stops at 5 and is linked between 3 and 5.
		While m.IsLastMovement = False
			m = m.Next_

			If m.ID > newOldMovement.ID Then
				' We have found the Movement that the newOldMovement shall pass in front of.
				Dim p As OldMovement = m.Previous
				p.Next_ = newOldMovement
				m.Previous = newOldMovement
				newOldMovement.Previous = p
				newOldMovement.Next_ = m
				Return
			End If
		End While
	End Sub

	Public Function Contains(m As OldMovement) As Boolean Implements ICollection(Of OldMovement).Contains
		Return _moves.Contains(m)
	End Function

	Public Function IndexOf(m As OldMovement) As Integer Implements IList(Of OldMovement).IndexOf
		Return _moves.IndexOf(m)
	End Function

	Public Overridable Sub Clear() Implements ICollection(Of OldMovement).Clear
		' Each movement is unlinked and detached, then a single Reset event replaces per-item
		' Remove events.
		For Each m As OldMovement In _moves.ToList
			RemoveMovement(m)
			RemoveHandler m.IsDirtyChanged, AddressOf HandleDirtyChildren
		Next

		_moves.Clear()

		ActivityLog.LogInfo(Me, "Reset movement collection")
		RaiseEvent CollectionChanged(Nothing, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
		RaiseEvent MovementCollectionReset()
		RaiseEvent IsDirty()
	End Sub

	Public Sub RemoveAt(index As Integer) Implements IList(Of OldMovement).RemoveAt
		Me.Remove(_moves.Item(index))
	End Sub

	Public Overridable Function Remove(m As OldMovement) As Boolean Implements ICollection(Of OldMovement).Remove
		' An unknown movement returns False with no log or events.
		If Me.Contains(m) = False Then Return False
		RemoveMovement(m)

		' The index is read before removal because the Remove event args must report the old
		' position.
		Dim index As Integer = _moves.IndexOf(m)
		Dim ret As Boolean = _moves.Remove(m)
		RemoveHandler m.IsDirtyChanged, AddressOf HandleDirtyChildren
		ActivityLog.LogInfo(Me, String.Format("Removed {0}", m.ToString()))

		RaiseEvent CollectionChanged(m, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, m, index))
		RaiseEvent MovementRemoved(m)
		RaiseEvent IsDirty()

		Return ret
	End Function

	''' <summary>
	''' Touches only the chain, never _moves; a removed end movement is reset to self-links.
	''' </summary>
	Private Sub RemoveMovement(oldMovement As OldMovement)
		If oldMovement Is _firstOldMovement AndAlso oldMovement Is _lastOldMovement Then
			_firstOldMovement = Nothing
			_lastOldMovement = Nothing
		ElseIf oldMovement Is _firstOldMovement Then
			_firstOldMovement = oldMovement.Next_
			_firstOldMovement.Previous = _firstOldMovement
			oldMovement.Previous = oldMovement
			oldMovement.Next_ = oldMovement
		ElseIf oldMovement Is _lastOldMovement Then
			_lastOldMovement = oldMovement.Previous
			_lastOldMovement.Next_ = _lastOldMovement
			oldMovement.Previous = oldMovement
			oldMovement.Next_ = oldMovement
		Else
			Dim prev As OldMovement = oldMovement.Previous
			Dim nex As OldMovement = oldMovement.Next_

			prev.Next_ = nex
			nex.Previous = prev
		End If
	End Sub

	Public Function GetNextMovement(oldMovement As OldMovement) As OldMovement Implements IMovementList.GetNextMovement
		Return oldMovement.Next_
	End Function

	Public Function GetPrevMovement(oldMovement As OldMovement) As OldMovement Implements IMovementList.GetPrevMovement
		Return oldMovement.Previous
	End Function

	''' <summary>
	''' Returns the Previous of the first movement whose ID is at least the given one: with IDs 1, 3
	''' and 5, asking for 4 gives 3, 3 gives 1, 6 gives 5, and 0.5 gives the head 1 because the head
	''' is its own Previous.
	''' </summary>
	Public Function GetNearestPrevMovement(oldMovement As OldMovement) As OldMovement Implements IMovementList.GetNearestPrevMovement
		If Me.Count = 0 Then Return Nothing
		If oldMovement Is Nothing Then Return Nothing

		Dim prev As OldMovement = GetFirstMovement()

		' Spin through the Movements until we find the correct one
		While prev.IsLastMovement = False
			If prev.ID >= oldMovement.ID Then
				Return prev.Previous
			End If
			prev = prev.Next_
		End While

		If prev.ID >= oldMovement.ID Then
			Return GetLastMovement.Previous
		End If

		Return GetLastMovement()
	End Function

	''' <summary>
	''' With IDs 1, 3 and 5, asking for 3 gives 5 (the match's successor), 2 gives 3, and 4, 5 or 6
	''' give the tail 5, which the loop never tests.
	''' </summary>
	Public Function GetNearestNextMovement(oldMovement As OldMovement) As OldMovement Implements IMovementList.GetNearestNextMovement
		If Me.Count = 0 Then Return Nothing
		If oldMovement Is Nothing Then Return Nothing

		Dim nex As OldMovement = GetFirstMovement()

		' Spin through the Movements until we find the correct one
		While nex.IsLastMovement = False
			If Math.Abs(nex.ID - oldMovement.ID) < 0.0001 Then
				Return nex.Next_
			End If

			If nex.ID > oldMovement.ID Then
				Return nex
			End If

			nex = nex.Next_
		End While

		Return GetLastMovement()
	End Function

	Public Function GetFirstMovement() As OldMovement Implements IMovementList.GetFirstMovement
		Return _firstOldMovement
	End Function

	Public Function GetLastMovement() As OldMovement Implements IMovementList.GetLastMovement
		Return _lastOldMovement
	End Function

	Public Function GetNextNewValidID() As Double Implements IMovementList.GetNextNewValidID
		' The chain tail holds the highest ID, so a tail ID of 4.5 yields 5.5.
		If _lastOldMovement Is Nothing Then Return 1 ' 1 is new ID as no more movements.

		Return _lastOldMovement.ID + 1
	End Function

	Public Function HasKey(id As Double) As Boolean Implements IMovementList.HasKey
		For Each m As OldMovement In _moves
			' The 0.0001 tolerance makes 2.00005 a duplicate of 2.
			If Math.Abs(m.ID - id) < 0.0001 Then Return True
		Next

		Return False
	End Function

	Public Function GetSortedList() As List(Of OldMovement)
		' Returns a new list; OrderBy keeps list order for equal IDs.
		Return Me.OrderBy(Function(m) m.ID).ToList()
	End Function

	Public Function GetById(id As Double) As OldMovement
		' Uses exact equality, unlike HasKey, so asking for 2 does not find 2.00005 even though
		' HasKey(2) is True.
		Return If(Me.Count > 0, _moves.FirstOrDefault(Function(movement) movement.ID.Equals(id)), Nothing)
	End Function

	''' <summary>
	''' With _moves holding IDs 5, 1 and 3, ID 1 moves to index 0, then 3 to index 1, leaving 1, 3,
	''' 5; links and both ends are rebuilt from that order.
	''' </summary>
	Public Sub Sort()
		If Me.Count = 0 Then Return
		' First move all the items
		Dim targetIndex As Integer = 0
		For Each movement As OldMovement In Me.GetSortedList()
			' Earlier slots already hold the smaller IDs, so this movement's current index is
			' always at or after targetIndex.
			Me.MoveItem(Me.IndexOf(movement), targetIndex)

			' Now correct the Previous of the item we just moved
			If targetIndex > 0 Then
				Me.Item(targetIndex).Previous = Me.Item(targetIndex - 1)
			Else
				Me.Item(targetIndex).Previous = Me.Item(targetIndex)
			End If

			targetIndex += 1
		Next

		' Now correct all the Movement's Next
		If Me.Count = 1 Then
			Me.Item(0).Next_ = Me.Item(0)
		Else
			For i = 0 To Me.Count - 2
				Me.Item(i).Next_ = Me.Item(i + 1)
			Next
			Me.Item(Me.Count - 1).Next_ = Me.Item(Me.Count - 1)
		End If

		' Finally, correct the First and Last Movement
		_lastOldMovement = Me.Item(Count - 1)
		_firstOldMovement = Me.Item(0)
	End Sub

	''' <summary>
	''' Reorders only the list, so the chain links stay as they were; only a Move event is raised.
	''' </summary>
	Public Sub MoveItem(oldIndex As Integer, newIndex As Integer)
		Dim movingItem As OldMovement = _moves.Item(oldIndex)
		_moves.RemoveAt(oldIndex)
		_moves.Insert(newIndex, movingItem)

		RaiseEvent CollectionChanged(movingItem, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Move, movingItem, newIndex, oldIndex))
	End Sub

	Public Function GetMovementByParent(parentOldMovement As OldMovement) As OldMovement Implements IMovementList.GetMovementByParent
		For Each m As OldMovement In _moves
			' Matches Parent by reference and returns the first hit in list order, or Nothing.
			If m.Parent Is parentOldMovement Then Return m
		Next

		Return Nothing
	End Function

	Public Sub CopyTo(array As OldMovement(), arrayIndex As Integer) Implements ICollection(Of OldMovement).CopyTo
		_moves.CopyTo(array, arrayIndex)
	End Sub

	''' <summary>
	''' Both enumerators follow list order, which is ID order only after Sort.
	''' </summary>
	Public Function IEnumerable_GetEnumerator() As IEnumerator(Of OldMovement) Implements IEnumerable(Of OldMovement).GetEnumerator
		Return _moves.GetEnumerator()
	End Function

	Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
		Return _moves.GetEnumerator()
	End Function
End Class
