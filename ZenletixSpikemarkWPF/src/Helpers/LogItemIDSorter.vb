' IComparer classes that order LogItem objects for non-generic sorts: by ID, or by message,
' severity or subject with ID as the tiebreaker. Each compare checks for null arguments first and
' then casts both to LogItem, so any other type raises InvalidCastException. Falling back to ID
' means two different items are never ranked equal merely because their text matches, as long as
' their IDs differ.
Imports System.Collections
Imports ZENLETIX.Logging

Namespace Helpers
Public Class LogItemIDSorter
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        ' A null x is checked first and ranks below y, and a null y ranks above a non-null x.
        If x Is Nothing Then Return -1
        If y Is Nothing Then Return 1
        Dim xItem As ZENLETIX.Logging.LogItem = CType(x, ZENLETIX.Logging.LogItem)
        Dim yItem As ZENLETIX.Logging.LogItem = CType(y, ZENLETIX.Logging.LogItem)
        Return xItem.ID.CompareTo(yItem.ID)
    End Function

End Class

Public Class LogItemMessageSorter
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        If x Is Nothing Then Return -1
        If y Is Nothing Then Return 1
        Dim xItem As ZENLETIX.Logging.LogItem = CType(x, ZENLETIX.Logging.LogItem)
        Dim yItem As ZENLETIX.Logging.LogItem = CType(y, ZENLETIX.Logging.LogItem)
        ' Equal messages fall back to ID order, so repeated messages keep a fixed order among
        ' themselves.
        If xItem.Message <> yItem.Message Then
            Return xItem.Message.CompareTo(yItem.Message)
        Else
            Return xItem.ID.CompareTo(yItem.ID)
        End If
    End Function

End Class

Public Class LogItemSeveritySorter
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        If x Is Nothing Then Return -1
        If y Is Nothing Then Return 1
        Dim xItem As ZENLETIX.Logging.LogItem = CType(x, ZENLETIX.Logging.LogItem)
        Dim yItem As ZENLETIX.Logging.LogItem = CType(y, ZENLETIX.Logging.LogItem)
        If xItem.Severity <> yItem.Severity Then
            ' Severities are compared by their ToString text, so the order follows that text
            ' alphabetically rather than any numeric value behind it.
            Return xItem.Severity.ToString.CompareTo(yItem.Severity.ToString)
        Else
            Return xItem.ID.CompareTo(yItem.ID)
        End If
    End Function

End Class

Public Class LogItemSubjectSorter
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        If x Is Nothing Then Return -1
        If y Is Nothing Then Return 1
        Dim xItem As ZENLETIX.Logging.LogItem = CType(x, ZENLETIX.Logging.LogItem)
        Dim yItem As ZENLETIX.Logging.LogItem = CType(y, ZENLETIX.Logging.LogItem)
        ' The shared String.Equals and String.Compare accept Nothing subjects, and String.Compare
        ' ranks Nothing before any string.
        If Not String.Equals(xItem.Subject, yItem.Subject) Then
            Return String.Compare(xItem.Subject, yItem.Subject)
        Else
            Return xItem.ID.CompareTo(yItem.ID)
        End If
    End Function

End Class
End Namespace
