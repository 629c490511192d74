Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media

Namespace Converters

    ''' <summary>
    ''' Fills the selection bounds orange while the stagehand is selected, and leaves them unfilled
    ''' otherwise, like SelectedToBrushConverter does for a matching instance.
    ''' </summary>
    Public Class SelectedBooleanToBrushConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If TypeOf value Is Boolean AndAlso CBool(value) Then
                Return New SolidColorBrush(Colors.Orange)
            End If
            Return Nothing
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace
