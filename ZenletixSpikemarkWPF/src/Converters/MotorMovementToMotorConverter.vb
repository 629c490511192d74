' Finds the movement in a cue that drives a given stagehand, for a multi-value binding whose first
' value is a Stagehand and whose second is an OldCue. Convert searches the cue, and ConvertBack
' reduces a chosen movement back to its stagehand.
Imports System.Globalization
Imports System.Windows.Data
Imports Zenletix.SpikemarkCore

Namespace Converters

    Public Class MotorMovementToMotorConverter
        Implements IMultiValueConverter

        ''' <summary>
        ''' Matches by reference, not equality, and returns the first hit. Each top-level movement
        ''' is checked before its own children, and group children are searched only one level deep.
        ''' Nothing means that no movement in the cue uses the stagehand.
        ''' </summary>
        Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
            Dim mtr As Stagehand = values(0)
            Dim cue As SpikemarkCore.Persistence.V2.Models.OldCue = values(1)
            For Each m As SpikemarkCore.Persistence.V2.Models.OldMovement In cue.Children
                If m.Stagehand Is mtr Then Return m
                If TypeOf (m) Is SpikemarkCore.Persistence.V2.Models.OldGroupMovement Then
                    For Each sub_m As SpikemarkCore.Persistence.V2.Models.OldMovement In m.Children
                        If sub_m.Stagehand Is mtr Then Return sub_m
                    Next
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Yields a one-element array holding only the movement's stagehand, and Nothing for a null
        ''' movement.
        ''' </summary>
        Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
            Dim movement As SpikemarkCore.Persistence.V2.Models.OldMovement = value
            If movement IsNot Nothing Then
                Return {movement.Stagehand}
            Else
                Return Nothing
            End If
        End Function

    End Class

End Namespace
