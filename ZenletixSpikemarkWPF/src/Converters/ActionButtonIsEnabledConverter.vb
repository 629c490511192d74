Imports System.Globalization
Imports System.Windows.Data

Namespace Converters

    ''' <summary>
    ''' Enables an action button of the movement editor while an action is bound to it (a Boolean
    ''' is taken as it is). The variants below give each button group of the editor its own key.
    ''' </summary>
    Public Class ActionButtonIsEnabledConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If TypeOf value Is Boolean Then Return value
            Return value IsNot Nothing
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function

    End Class

    ''' <summary>
    ''' For the signal/ramp percentage buttons; same test as ActionButtonIsEnabledConverter.
    ''' </summary>
    Public Class ActionButtonIsEnabledConverterSRPercentDisabled
        Inherits ActionButtonIsEnabledConverter
    End Class

    ''' <summary>
    ''' For the maximum-time buttons; same test as ActionButtonIsEnabledConverter.
    ''' </summary>
    Public Class ActionButtonIsEnabledConverterTimeMaxDisabled
        Inherits ActionButtonIsEnabledConverter
    End Class

    ''' <summary>
    ''' For the absolute/relative move buttons; same test as ActionButtonIsEnabledConverter.
    ''' </summary>
    Public Class ActionButtonIsEnabledConverterAbsoluteRelativeDisabled
        Inherits ActionButtonIsEnabledConverter
    End Class

    ''' <summary>
    ''' For the repeat-value buttons; same test as ActionButtonIsEnabledConverter.
    ''' </summary>
    Public Class ActionButtonIsEnabledConverterRepeatValuesEnabled
        Inherits ActionButtonIsEnabledConverter
    End Class

End Namespace
