' Ordered list of Preset that implements IList for binding, raising CollectionChanged and its own
' PresetAdded/PresetRemoved events, logging each edit, and tracking a dirty flag. While a preset
' is in the list, the collection listens to its IsDirtyChanged, so a preset becoming dirty marks
' the collection dirty. Clearing the collection's flag in turn clears every preset's flag. Insert,
' Remove, RemoveAt, Replace and Clear all set IsDirty to True; Move leaves it alone.
Imports System.ComponentModel
Imports System.Collections.Specialized
Imports ZENLETIX.Logging

Public Class PresetCollection
    Implements INotifyCollectionChanged, IList(Of Preset), IPersistable

    Public Delegate Sub PresetAddedEventHandler(ByVal newPreset As Preset)
    Public Delegate Sub PresetRemovedEventHandler(ByVal oldPreset As Preset)
    Public Event IsDirtyChanged(ByVal sender As IPersistable) Implements IPersistable.IsDirtyChanged
    Public Event CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Implements INotifyCollectionChanged.CollectionChanged
    Public Event PresetAdded As PresetAddedEventHandler
    Public Event PresetRemoved As PresetRemovedEventHandler


    Private _presets As List(Of Preset)

    Public Sub New()
        _presets = New List(Of Preset)
    End Sub

    Private _isDirty As Boolean = False
    Public Property IsDirty As Boolean Implements IPersistable.IsDirty
        Get
            Return _isDirty
        End Get
        Set(ByVal newValue As Boolean)
            ' Only a real change runs; clearing the flag cascades to each preset, and their
            ' resulting events do not loop back because the handler reacts only to True.
            If newValue <> _isDirty Then
                _isDirty = newValue
                If Not _isDirty Then
                    For Each p As Preset In _presets
                        p.IsDirty = False
                    Next
                End If
                RaiseEvent IsDirtyChanged(Me)
            End If
        End Set
    End Property

    Public ReadOnly Property Count As Integer Implements ICollection(Of Preset).Count
        Get
            Return _presets.Count
        End Get
    End Property


    Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of Preset).IsReadOnly
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The setter goes through Replace, so assigning Nothing is ignored and handlers are swapped.
    ''' </summary>
    Public Property Item(ByVal index As Integer) As Preset Implements IList(Of Preset).Item
        Get
            Return _presets(index)
        End Get
        Set(ByVal value As Preset)
            Replace(index, value)
        End Set
    End Property

    Public Sub Add(ByVal p As Preset) Implements ICollection(Of Preset).Add
        ' Appending is an insert at index Count.
        Insert(Count, p)
    End Sub

    Public Sub Insert(ByVal index As Integer, ByVal p As Preset) Implements IList(Of Preset).Insert
        ' Nothing is ignored silently; an out-of-range index throws from List.Insert before any
        ' handler is attached or event raised.
        If p Is Nothing Then Exit Sub
        _presets.Insert(index, p)
        ' Each insert adds one subscription, so a preset added twice is subscribed twice and each
        ' removal detaches one.
        AddHandler p.IsDirtyChanged, AddressOf HandlePresetIsDirtyChanged
        RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, p))
        RaiseEvent PresetAdded(p)
        ActivityLog.LogInfo(Me, $"Added {p}")
        IsDirty = True
    End Sub

    Public Function Remove(ByVal p As Preset) As Boolean Implements ICollection(Of Preset).Remove
        If p Is Nothing Then Return False
        ' IndexOf finds the first occurrence, so only that one copy is removed.
        Dim index As Integer = _presets.IndexOf(p)
        If index = -1 Then Return False
        RemoveAt(index)
        Return True
    End Function

    Public Sub RemoveAt(ByVal index As Integer) Implements IList(Of Preset).RemoveAt
        ' An out-of-range index throws here, before the list or subscriptions change.
        Dim removedPreset As Preset = _presets(index)
        _presets.RemoveAt(index)
        RemoveHandler removedPreset.IsDirtyChanged, AddressOf HandlePresetIsDirtyChanged
        RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, removedPreset))
        RaiseEvent PresetRemoved(removedPreset)
        ActivityLog.LogInfo(Me, $"Removed {removedPreset}")
        IsDirty = True
    End Sub

    ''' <summary>
    ''' Clear raises a single Reset notification and no PresetRemoved events.
    ''' </summary>
    Public Sub Clear() Implements ICollection(Of Preset).Clear
        ActivityLog.LogInfo(Me, "Resetting")
        Dim p As Preset
        For Each p In _presets
            RemoveHandler p.IsDirtyChanged, AddressOf HandlePresetIsDirtyChanged
        Next p
        _presets.Clear()
        RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
        IsDirty = True
    End Sub

    Public Function Contains(ByVal p As Preset) As Boolean Implements ICollection(Of Preset).Contains
        Return _presets.Contains(p)
    End Function

    Public Function IndexOf(ByVal p As Preset) As Integer Implements IList(Of Preset).IndexOf
        Return _presets.IndexOf(p)
    End Function

    Public Sub CopyTo(ByVal array() As Preset, ByVal arrayIndex As Integer) Implements ICollection(Of Preset).CopyTo
        _presets.CopyTo(array, arrayIndex)
    End Sub

    ' Implement IEnumerable<T> (generic Preset-specific enumerable)
    Public Function GetEnumerator() As IEnumerator(Of Preset) Implements IEnumerable(Of Preset).GetEnumerator
        Return _presets.GetEnumerator
    End Function

    ' Implement back-compatible IEnumerable (weakly-typed enumerable)
    Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _presets.GetEnumerator
    End Function

    ''' <summary>
    ''' Replace raises only a Replace notification with the index, not PresetAdded or PresetRemoved;
    ''' Nothing is ignored.
    ''' </summary>
    Public Sub Replace(ByVal index As Integer, ByVal newItem As Preset)
        If newItem Is Nothing Then Exit Sub
        Dim oldItem As Preset = _presets(index)
        _presets(index) = newItem
        RemoveHandler oldItem.IsDirtyChanged, AddressOf HandlePresetIsDirtyChanged
        AddHandler newItem.IsDirtyChanged, AddressOf HandlePresetIsDirtyChanged
        RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Replace, newItem, oldItem, index))
        ActivityLog.LogInfo(Me, $"Replaced {oldItem} with {newItem}")
        IsDirty = True
    End Sub

    Public Sub Move(ByVal index As Integer, ByVal movingItem As Preset)
        If movingItem Is Nothing Then Exit Sub
        ' oldIndex is taken before removal, and index is the position in the list after removal:
        ' with [A,B,C], Move(2, A) removes A to give [B,C], then inserts at 2 to give [B,C,A].
        Dim oldIndex As Integer = _presets.IndexOf(movingItem)
        _presets.Remove(movingItem)
        _presets.Insert(index, movingItem)
        RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Move, movingItem, index, oldIndex))
        ActivityLog.LogInfo(Me, $"Moved {movingItem} to index {index}")
    End Sub

    Public Overrides Function ToString() As String
        Return $"Preset collection of {Count} presets"
    End Function

    ''' <summary>
    ''' Only a preset becoming dirty is passed up; a preset becoming clean never clears the
    ''' collection's flag.
    ''' </summary>
    Private Sub HandlePresetIsDirtyChanged(ByVal sender As IPersistable)
        If sender.IsDirty Then IsDirty = True
    End Sub

End Class
