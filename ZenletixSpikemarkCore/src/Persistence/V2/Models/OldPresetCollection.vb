' Keeps an ordered list of OldPreset objects behind IList and INotifyCollectionChanged, and turns
' every change into events. All insertions go through Insert, which subscribes to the preset's
' dirty and property-changed events. All removals go through Remove or Clear, which unsubscribe.
' Each change logs, raises CollectionChanged, then a specific Preset event, then IsDirty. A
' child's property changes come back out as PresetUpdated, and its dirty changes as IsDirty.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports Zenletix.SpikemarkCore.Persistence.V2.Models
Imports System.Collections.Generic
Imports System.Linq
Imports ZENLETIX.Logging

Namespace Persistence.V2.Models
    Public Class OldPresetCollection
        Implements INotifyCollectionChanged
        Implements IList(Of OldPreset)

        Public Event PresetAdded(ByVal oldPreset As OldPreset)
        Public Event PresetRemoved(ByVal oldPreset As OldPreset)

        Public Event PresetCollectionReset()

        Public Event IsDirty()
        Public Event PresetUpdated(ByVal oldPreset As OldPreset, ByVal e As PropertyChangedEventArgs)

        Public Event CollectionChanged As NotifyCollectionChangedEventHandler Implements INotifyCollectionChanged.CollectionChanged


        ''' <summary>
        ''' Backing store whose order is the index order; each element in it has this collection's
        ''' two handlers attached.
        ''' </summary>
        Private ReadOnly _presets As New List(Of OldPreset)

        Public ReadOnly Property Count As Integer Implements ICollection(Of OldPreset).Count
            Get
                Return _presets.Count
            End Get
        End Property

        ''' <summary>
        ''' Never assigned, so it always reports False.
        ''' </summary>
        Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of OldPreset).IsReadOnly

        Public Property Item(ByVal index As Integer) As OldPreset Implements IList(Of OldPreset).Item
            Get
                Return _presets(index)
            End Get
            Set
                ' Replacing is done as a Remove then an Insert, so listeners see a Remove and then
                ' an Add rather than a Replace, and IsDirty fires twice.
                Me.RemoveAt(index)
                Me.Insert(index, Value)
            End Set
        End Property

        ''' <summary>
        ''' Wraps the cue in a new preset, appends it through the normal Add path and returns it so
        ''' the caller can use it.
        ''' </summary>
        Public Function Add(ByVal c As OldCue) As OldPreset
            Dim p As OldPreset = New OldPreset(c)
            Add(p)
            Return p
        End Function

        Public Sub Add(ByVal oldPreset As OldPreset) Implements ICollection(Of OldPreset).Add
            ' Inserting at Count appends, so Add gets the same subscriptions and notifications as
            ' Insert.
            Insert(Count, oldPreset)
        End Sub

        Public Sub Insert(ByVal index As Integer, ByVal oldPreset As OldPreset) Implements IList(Of OldPreset).Insert

            ' An index outside 0 to Count throws here, before any handlers are attached or events
            ' raised.
            _presets.Insert(index, oldPreset)

            AddHandler oldPreset.IsDirtyChanged, AddressOf Me.HandleDirtyChildren
            AddHandler oldPreset.PropertyChanged, AddressOf Me.HandleUpdatedChildren

            ActivityLog.LogInfo(Me, $"Added {oldPreset}")

            ' The sender is the preset itself, and the Add arguments carry no index.
            RaiseEvent CollectionChanged(oldPreset, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, oldPreset))

            RaiseEvent PresetAdded(oldPreset)

            RaiseEvent IsDirty()

        End Sub

        Public Function IndexOf(ByVal item As OldPreset) As Integer Implements IList(Of OldPreset).IndexOf
            Return _presets.IndexOf(item)
        End Function

        Public Function FindById(ByVal id As Guid) As OldPreset
            ' Returns Nothing when no preset has the id, or the first match if several do.
            Return _presets.FirstOrDefault(Function(preset) preset.Id = id)
        End Function

        Public Function Contains(ByVal item As OldPreset) As Boolean Implements ICollection(Of OldPreset).Contains
            Return _presets.Contains(item)
        End Function

        Public Sub RemoveAt(ByVal index As Integer) Implements IList(Of OldPreset).RemoveAt
            ' Resolves the item and delegates, so unsubscribing and notifying stay in Remove.
            Remove(_presets(index))
        End Sub

        Public Function Remove(ByVal oldPreset As OldPreset) As Boolean Implements ICollection(Of OldPreset).Remove

            RemoveHandler oldPreset.IsDirtyChanged, AddressOf Me.HandleDirtyChildren
            RemoveHandler oldPreset.PropertyChanged, AddressOf Me.HandleUpdatedChildren
            ' The index is read before removal because removal shifts later items down.
            Dim index As Integer = _presets.IndexOf(oldPreset)
            Dim res As Boolean = _presets.Remove(oldPreset)
            ' A preset that is not in the list still logs and raises all three events, with index
            ' -1 and a False result.
            ActivityLog.LogInfo(Me, $"Removed {oldPreset}")
            RaiseEvent CollectionChanged(oldPreset, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, oldPreset, index))

            RaiseEvent PresetRemoved(oldPreset)

            RaiseEvent IsDirty()

            Return res

        End Function

        Public Sub Clear() Implements ICollection(Of OldPreset).Clear

            ' Handlers are detached before the list is emptied, so the dropped presets no longer
            ' raise this collection's events.
            For Each preset As OldPreset In _presets
                RemoveHandler preset.IsDirtyChanged, AddressOf Me.HandleDirtyChildren
                RemoveHandler preset.PropertyChanged, AddressOf Me.HandleUpdatedChildren
            Next

            _presets.Clear()
            ActivityLog.LogInfo(Me, "Reset preset collection")
            ' A Reset carries no items, so listeners have to re-read the whole collection.
            RaiseEvent CollectionChanged(Nothing, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))

            RaiseEvent PresetCollectionReset()

            RaiseEvent IsDirty()

        End Sub


        Public Sub CopyTo(ByVal array() As OldPreset, ByVal arrayIndex As Integer) Implements ICollection(Of OldPreset).CopyTo
            _presets.CopyTo(array, arrayIndex)
        End Sub


        Public Function IEnumerable_GetEnumerator() As IEnumerator(Of OldPreset) Implements IEnumerable(Of OldPreset).GetEnumerator
            Return _presets.GetEnumerator()
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _presets.GetEnumerator()
        End Function

        Private Sub HandleUpdatedChildren(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
            ' The cast holds because only presets added through Insert are subscribed.
            RaiseEvent PresetUpdated(DirectCast(sender, OldPreset), e)
        End Sub

        Private Sub HandleDirtyChildren(ByVal sender As IPersistable)
            ' The sender is ignored, so any child becoming dirty raises one collection-wide
            ' IsDirty.
            RaiseEvent IsDirty()
        End Sub
    End Class
End Namespace
