' Holds a movement's child movements as an observable list. Removing one also detaches it, and any
' group children, from their stagehands' movement lists.
Imports System.Collections.ObjectModel

Public Class ChildMoveCollection
    Inherits ObservableCollection(Of Movement)

    ''' <summary>
    ''' Shadows rather than overrides the base Remove, so calls made through a base-class or
    ''' interface reference skip the stagehand cleanup.
    ''' </summary>
    Public Shadows Sub Remove(m As Movement)
        If Not Contains(m) Then Return
        m.Stagehand.Movements.Remove(m)
        Dim gm As GroupMovement = TryCast(m, GroupMovement)
        If gm IsNot Nothing Then
            For Each _m In gm.Children
                _m.Stagehand.Movements.Remove(_m)
            Next
        End If
        MyBase.Remove(m)
    End Sub

    Public Function GetMovementByParentId(ByVal id As Double) As Movement
        Return Me.FirstOrDefault(Function(movement) movement.ID.Equals(id))
    End Function

    Public Function GetMoveByStagehandId(ByVal sid As Guid) As Movement
        Return Me.FirstOrDefault(Function(movement) movement.Stagehand.ID = sid)
    End Function
End Class
