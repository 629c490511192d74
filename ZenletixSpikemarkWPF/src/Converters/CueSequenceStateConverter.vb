Imports System.Globalization
Imports System.Windows.Data
Imports Zenletix.SpikemarkCore.GoableStates

Namespace Converters

    ''' <summary>
    ''' Shows a cue's or sequence's state by its short name; no state shows as empty text.
    ''' </summary>
    Public Class CueSequenceStateConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Dim state = TryCast(value, BaseGoableState)
            If state Is Nothing Then Return String.Empty
            Return state.ShortName
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace
