' Stand-in for the ZENLETIX.DataStructures library (not available): an observable sorted set,
' written from the callers in the three parts (New, Add, Remove, Contains, the index read
' Playbacks(0), CollectionChanged and LINQ over it; its items, Playback and Permission, are
' comparable).
Imports System.Collections.Generic
Imports System.Collections.ObjectModel

Namespace ZENLETIX.DataStructures

    ''' <summary>
    ''' An ObservableCollection kept in the order of the items' own comparison (IComparable), like a
    ''' SortedSet: an item that compares equal to one already held is not added. Its notifications
    ''' carry indexes, so WPF views can follow it.
    ''' </summary>
    Public Class ObservableSet(Of T)
        Inherits ObservableCollection(Of T)

        Protected Overrides Sub InsertItem(index As Integer, item As T)
            Dim itemComparer As Comparer(Of T) = Comparer(Of T).Default
            Dim position As Integer = 0
            While position < Count
                Dim order As Integer = itemComparer.Compare(Me(position), item)
                If order = 0 Then Return
                If order > 0 Then Exit While
                position += 1
            End While
            MyBase.InsertItem(position, item)
        End Sub

    End Class

End Namespace
