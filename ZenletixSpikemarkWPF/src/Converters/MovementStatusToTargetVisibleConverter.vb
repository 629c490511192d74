Imports System.Globalization
Imports System.Windows.Data
Imports Zenletix.SpikemarkCore.GoableStates

Namespace Converters

    ''' <summary>
    ''' Takes the state of a motor's current movement and returns a Boolean, not a Visibility: the
    ''' target wagon shows while the movement is loaded (fully or partly) or running.
    ''' </summary>
    Public Class MovementStatusToTargetVisibleConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Dim state = TryCast(value, BaseGoableState)
            If state Is Nothing Then Return False
            Return state.IsLoaded OrElse state.IsPartiallyLoaded OrElse state.IsRunning
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace
