' Reports how far a motor movement has progressed toward its target, as a fraction from 0 to 1. It
' reads five bound values by position and gives 0 unless the movement belongs to the show's
' current cue. It then computes the travelled share of the start-to-target distance and clamps it.
' It inherits from IsConnectedConverter but neither calls nor reuses that base logic.
Imports System.Globalization
Imports System.Windows.Data
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Persistence.V2.Models

Namespace Converters
Public Class CuedPositionToPercentCompleteConverter
    Inherits IsConnectedConverter
    Implements IMultiValueConverter

    Public Overloads Function Convert(values() As Object,
                            ByVal targetType As Type,
                            ByVal parameter As Object,
                            ByVal culture As CultureInfo) _
        As Object Implements IMultiValueConverter.Convert

        ' The order is fixed: cued, current, start and target positions, then the movement itself;
        ' CDbl throws on values that cannot convert.
        Dim cuedPosition As Double = CDbl(values(0))
        Dim currentPosition As Double = CDbl(values(1))
        Dim movementStartPosition As Double = CDbl(values(2))
        Dim movementTargetPosition As Double = CDbl(values(3))
        Dim motorMovement As OldMotorMovement = CType(values(4), OldMotorMovement)

        Dim percentComplete As Double

        If Show.Instance _
            .CueSelectionManager _
            .CurrentCue Is Nothing = True Then
            Return 0.0#
        End If

        ' Cue number and the movement's parent ID are treated as equal when they differ by less
        ' than 0.001.
        If Not (Math.Abs(Show.Instance.CueSelectionManager.CurrentCue.CueNumber - motorMovement.Parent.ID) < 0.001) Then Return 0.0#

        ' And evaluates both sides; the early 1.0 needs the motor to sit at its cued spot and also
        ' not to have left its start.
        If Math.Abs(cuedPosition - currentPosition) < 0.001 And
            Math.Abs(currentPosition - movementStartPosition) < 0.001 Then
            'If it is in its cued location and we aren't moving then the percentage should be up
            'this handles the edge case of cues without movementwhere 0% are caused
            Return 1.0#
        End If


        ' Example: start 10, target 20 and current 15 give (15-10)/(20-10) = 0.5. Moving down,
        ' start 20, target 10 and current 12 give (20-12)/(20-10) = 0.8. If start equals target,
        ' the division gives infinity or NaN.
        If currentPosition > movementStartPosition Then
            percentComplete = (currentPosition - movementStartPosition) / (movementTargetPosition - movementStartPosition)
        Else
            percentComplete = (movementStartPosition - currentPosition) / (movementStartPosition - movementTargetPosition)
        End If

        ' Clamps to [0, 1]: overshoot past the target returns 1.0, and a NaN ratio fails both
        ' tests and also returns 1.0.
        If percentComplete < 0 Then
            Return 0.0
        ElseIf percentComplete <= 1.0 Then
            Return percentComplete
        Else
            Return 1.0
        End If

    End Function

    Public Overloads Function ConvertBack(ByVal value As Object,
                                ByVal targetTypes() As Type,
                                ByVal parameter As Object,
                                ByVal culture As CultureInfo) _
        As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
End Namespace
