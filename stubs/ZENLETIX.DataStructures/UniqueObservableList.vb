' Stand-in for the ZENLETIX.DataStructures library (not available): an observable list that holds
' each item once, written from the callers in the three parts (New, Add, Remove, Clear, Contains,
' Count, Item, CollectionChanged and LINQ over it).
Imports System.Collections.ObjectModel

Namespace ZENLETIX.DataStructures

    ''' <summary>
    ''' An ObservableCollection that ignores adding an item it already contains (compared with
    ''' Equals). Its notifications carry indexes, so WPF views can follow it.
    ''' </summary>
    Public Class UniqueObservableList(Of T)
        Inherits ObservableCollection(Of T)

        Protected Overrides Sub InsertItem(index As Integer, item As T)
            If Contains(item) Then Return
            MyBase.InsertItem(index, item)
        End Sub

    End Class

End Namespace
