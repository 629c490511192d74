Imports System.Collections.Specialized

Namespace GoableCollections
    ''' <summary>
    ''' Collections of <see cref="IGoable"/> items given to <see cref="ISequence"/>s to represent groups of
    ''' Steps.
    ''' </summary>
    ''' <remarks>This consolidates commonly implemented interfaces and provides a way to uniquely identify
    ''' this particular collection of items as being of the <see cref="IGoable"/> specific type without
    ''' needing to write code to support ONLY a <see cref="IGoableCollection"/>.</remarks>
    Public Interface IGoableCollection
        Inherits IList(Of IGoable), INotifyCollectionChanged

        ''' <summary>
        ''' The property is read-only but returns a mutable List, so callers can still change the
        ''' allowed types. IsGoableAllowed is the check to call before adding.
        ''' </summary>
        ReadOnly Property [AllowedTypes] As List(Of Type)

        ''' <summary>
        ''' Performs your logic to determine whether or not type <see cref="IGoable"/> is allowed into this collection.
        ''' </summary>
        ''' <param name="goable"></param>
        ''' <returns>True if the item is allowed.</returns>
        Function IsGoableAllowed(ByVal goable As IGoable) As Boolean

    End Interface
End Namespace
