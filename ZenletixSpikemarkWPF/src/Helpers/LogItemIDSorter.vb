Imports System.Collections
Imports ZENLETIX.Logging

Namespace Helpers
''' <summary>
''' Orders LogItem objects by ID for sorting log views.
''' </summary>
Public Class LogItemIDSorter
    Implements IComparer

    Public Function Compare(ByVal x1 As Object, ByVal y1 As Object) As Integer Implements System.Collections.IComparer.Compare
        ' Nothing sorts before any item.
        If x1 Is Nothing Then Return -1
        If y1 Is Nothing Then Return 1
        ' Every other item must be a LogItem, or CType throws here.
        Dim tI As ZENLETIX.Logging.LogItem = CType(x1, ZENLETIX.Logging.LogItem)
        Dim oI As ZENLETIX.Logging.LogItem = CType(y1, ZENLETIX.Logging.LogItem)
        Return tI.ID.CompareTo(oI.ID)
    End Function

End Class

''' <summary>
''' Orders LogItem objects by message, then by ID.
''' </summary>
Public Class LogItemMessageSorter
    Implements IComparer

    Public Function Compare(ByVal x1 As Object, ByVal y1 As Object) As Integer Implements System.Collections.IComparer.Compare
        If x1 Is Nothing Then Return -1
        If y1 Is Nothing Then Return 1
        Dim tI As ZENLETIX.Logging.LogItem = CType(x1, ZENLETIX.Logging.LogItem)
        Dim oI As ZENLETIX.Logging.LogItem = CType(y1, ZENLETIX.Logging.LogItem)
        If tI.Message <> oI.Message Then
            Return tI.Message.CompareTo(oI.Message)
        Else
            ' Equal messages fall back to ID so their order stays fixed.
            Return tI.ID.CompareTo(oI.ID)
        End If
    End Function

End Class

''' <summary>
''' Orders LogItem objects by severity, then by ID.
''' </summary>
Public Class LogItemSeveritySorter
    Implements IComparer

    Public Function Compare(ByVal x1 As Object, ByVal y1 As Object) As Integer Implements System.Collections.IComparer.Compare
        If x1 Is Nothing Then Return -1
        If y1 Is Nothing Then Return 1
        Dim tI As ZENLETIX.Logging.LogItem = CType(x1, ZENLETIX.Logging.LogItem)
        Dim oI As ZENLETIX.Logging.LogItem = CType(y1, ZENLETIX.Logging.LogItem)
        If tI.Severity <> oI.Severity Then
            ' Severities are ordered by the text of ToString, not by their value.
            Return tI.Severity.ToString.CompareTo(oI.Severity.ToString)
        Else
            Return tI.ID.CompareTo(oI.ID)
        End If
    End Function

End Class

''' <summary>
''' Orders LogItem objects by subject, then by ID.
''' </summary>
Public Class LogItemSubjectSorter
    Implements IComparer

    Public Function Compare(ByVal x1 As Object, ByVal y1 As Object) As Integer Implements System.Collections.IComparer.Compare
        If x1 Is Nothing Then Return -1
        If y1 Is Nothing Then Return 1
        Dim tI As ZENLETIX.Logging.LogItem = CType(x1, ZENLETIX.Logging.LogItem)
        Dim oI As ZENLETIX.Logging.LogItem = CType(y1, ZENLETIX.Logging.LogItem)
        ' String.Equals also compares Nothing subjects without a call on either one.
        If Not String.Equals(tI.Subject, oI.Subject) Then
            Return String.Compare(tI.Subject, oI.Subject)
        Else
            Return tI.ID.CompareTo(oI.ID)
        End If
    End Function

End Class
End Namespace
