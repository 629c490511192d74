' Turns a stagehand Guid into that stagehand's name from the current show, or into "Stagehands"
' when no match exists.
Imports System.Globalization
Imports System.Windows.Data
Imports Zenletix.SpikemarkCore

Namespace Converters
Public Class GuidToStagehandNameConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object,
            culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' CType needs a boxed Guid; the Guid itself is never shown, only the result of the lookup.
        Dim stagehandId As Guid = CType(value, Guid)
        Dim stagehand As Stagehand = Show.Instance.Stagehands.GetById(stagehandId)

        ' A format string holding only {0} yields the name as plain text.
        Return If(stagehand IsNot Nothing,
                  String.Format("{0}",
                                stagehand.Name),
                  "Stagehands")
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object,
            culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
