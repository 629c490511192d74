' Keeps movements in an observable collection, with a removal that ignores absent items and two
' lookups that return the first movement whose ID or stagehand ID matches, or Nothing if none
' does.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Diagnostics.CodeAnalysis


Namespace Persistence.V2.Models

    Public Class ChildMoveCollection
        Inherits ObservableCollection(Of OldMovement)

        ''' <summary>
        ''' Checks Contains first, so removing a movement that is not in the list does nothing, and
        ''' the base Boolean result is dropped.
        ''' </summary>
        Public Sub Remove(ByVal m As OldMovement)
            If Me.Contains(m) Then
                MyBase.Remove(m)
            End If
        End Sub


        ''' <summary>
        ''' Return the movement with a parent ID of <paramref name="id"/>
        ''' </summary>
        ''' <param name="id">Parent ID (Cue ID)</param>
        Public Function GetMovementByParentId(ByVal id As Double) As OldMovement

            ' Needs an exact Double match on the movement's own ID, e.g. 2.5 finds only 2.5.
            Return Me.FirstOrDefault(Function(movement) movement.ID.Equals(id))


        End Function

        Public Function GetMoveByStagehandId(ByVal sid As Guid) As OldMovement
            Return Me.FirstOrDefault(Function(movement) movement.Stagehand.ID = sid)
        End Function

    End Class

End Namespace
