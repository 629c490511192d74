' Enables a control only when a motor is bound in values(2), its wagon type in values(0) is
' Hyperstrobe or Peridactal, and the flag in values(1) is False.
Imports System.Globalization
Imports System.Windows.Data
Imports Zenletix.SpikemarkCore

Namespace Converters

    Public Class EnabledPeridactalConverter
        Implements IMultiValueConverter


        Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert

            Dim motorIsNotNothing = False
            ' TypeOf is False for Nothing, so with no motor bound the result is False and the
            ' other values are never read.
            If TypeOf values(2) Is Motor Then
                motorIsNotNothing = True
            End If

            If (motorIsNotNothing) Then
                Dim motorWagonIsHyperStrobe = CType(values(0), WagonType)
                ' Not on values(1) is late-bound; Or and And evaluate every operand, so values(1)
                ' is read even when the wagon type does not match.
                If (motorWagonIsHyperStrobe = WagonType.Hyperstrobe Or motorWagonIsHyperStrobe = WagonType.Peridactal) And (Not values(1)) Then
                    Return True
                End If
            End If
            Return False
        End Function

        Private Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            Throw New NotImplementedException
        End Function
    End Class
End Namespace
