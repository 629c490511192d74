Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows.Data

Namespace Global.Zenletix.WinFramework.Controls.WPFControls

    ''' <summary>
    ''' Shows an enum value by the text of its Description attribute, or by its name when it has
    ''' none. Any other value is shown as it is.
    ''' </summary>
    Public Class EnumDisplayTypeConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If value Is Nothing OrElse Not value.GetType().IsEnum Then Return value
            Dim field = value.GetType().GetField(value.ToString())
            Dim description = If(field Is Nothing, Nothing, CType(Attribute.GetCustomAttribute(field, GetType(DescriptionAttribute)), DescriptionAttribute))
            Return If(description Is Nothing, value.ToString(), description.Description)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace
