' Turns a stagehand Guid into a group-movement heading by looking up that stagehand in the current
' show.
Imports System.Globalization
Imports System.Windows.Data
Imports Zenletix.SpikemarkCore

Namespace Converters
Public Class GuidToMovementNameConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object,
            culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim stagehandId As Guid = CType(value, Guid)
        ' The lookup runs on every conversion, so a renamed stagehand appears only once the
        ' binding updates again.
        Dim stagehand As Stagehand = Show.Instance.Stagehands.GetById(stagehandId)

        ' A stagehand named "Left" gives "Left - Group Movement"; when no stagehand is found, the
        ' generic heading is used.
        Return If(stagehand IsNot Nothing,
                  String.Format("{0} - Group Movement",
                                stagehand.Name),
                  "Stagehand Movements")
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object,
            culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
