' Stand-in for the ZENLETIX.DataStructures library (not available): a dictionary that reports its
' changes, written from the callers in the three parts (New, Add, Remove, Clear, ContainsKey,
' TryGetValue, the Item indexer, Values, Count, CollectionChanged and For Each over its pairs).
Imports System.Collections
Imports System.Collections.Generic
Imports System.Collections.Specialized

Namespace ZENLETIX.DataStructures

    ''' <summary>
    ''' A Dictionary that raises CollectionChanged the way its callers read it: Add and Remove carry
    ''' the KeyValuePair, setting the value of an existing key is a Replace that carries the new and
    ''' old values, and Clear is a Reset.
    ''' </summary>
    Public Class ObservableDictionary(Of TKey, TValue)
        Implements IEnumerable(Of KeyValuePair(Of TKey, TValue)), INotifyCollectionChanged

        Private ReadOnly _dictionary As New Dictionary(Of TKey, TValue)()

        Public Event CollectionChanged As NotifyCollectionChangedEventHandler Implements INotifyCollectionChanged.CollectionChanged

        Public ReadOnly Property Count As Integer
            Get
                Return _dictionary.Count
            End Get
        End Property

        Public ReadOnly Property Values As Dictionary(Of TKey, TValue).ValueCollection
            Get
                Return _dictionary.Values
            End Get
        End Property

        ''' <summary>
        ''' Reading a missing key throws KeyNotFoundException. Setting a missing key adds it.
        ''' </summary>
        Default Public Property Item(key As TKey) As TValue
            Get
                Return _dictionary(key)
            End Get
            Set(value As TValue)
                Dim oldValue As TValue = Nothing
                If _dictionary.TryGetValue(key, oldValue) Then
                    _dictionary(key) = value
                    RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Replace, CObj(value), CObj(oldValue)))
                Else
                    Add(key, value)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Throws ArgumentException when the key is already present.
        ''' </summary>
        Public Sub Add(key As TKey, value As TValue)
            _dictionary.Add(key, value)
            RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, New KeyValuePair(Of TKey, TValue)(key, value)))
        End Sub

        Public Function Remove(key As TKey) As Boolean
            Dim value As TValue = Nothing
            If Not _dictionary.TryGetValue(key, value) Then Return False
            _dictionary.Remove(key)
            RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, New KeyValuePair(Of TKey, TValue)(key, value)))
            Return True
        End Function

        Public Sub Clear()
            _dictionary.Clear()
            RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
        End Sub

        Public Function ContainsKey(key As TKey) As Boolean
            Return _dictionary.ContainsKey(key)
        End Function

        Public Function TryGetValue(key As TKey, ByRef value As TValue) As Boolean
            Return _dictionary.TryGetValue(key, value)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of KeyValuePair(Of TKey, TValue)) Implements IEnumerable(Of KeyValuePair(Of TKey, TValue)).GetEnumerator
            Return _dictionary.GetEnumerator()
        End Function

        Private Function GetEnumeratorUntyped() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _dictionary.GetEnumerator()
        End Function

    End Class

End Namespace
