' Gives each movement state its own display color by mapping MovementStateEnum values to shared
' brushes from Brushes. The conversion is one-way, because ConvertBack throws.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media

Namespace Converters

    Public Class MovementStateToColorConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            ' The value is converted to MovementStateEnum before matching. States not listed
            ' below, such as unloaded, reach Case Else.
            Select Case CType(value, Zenletix.SpikemarkCore.Persistence.V2.Models.MovementStateEnum)
                Case Zenletix.SpikemarkCore.Persistence.V2.Models.MovementStateEnum.Cued
                    ' Brushes members are shared, frozen instances, so one object serves every
                    ' bound element and cannot be modified.
                    Return Brushes.Blue
                Case SpikemarkCore.Persistence.V2.Models.MovementStateEnum.Holding
                    Return Brushes.Yellow
                Case Zenletix.SpikemarkCore.Persistence.V2.Models.MovementStateEnum.Fault
                    Return Brushes.Red
                Case SpikemarkCore.Persistence.V2.Models.MovementStateEnum.Abort
                    Return Brushes.Pink
                Case Zenletix.SpikemarkCore.Persistence.V2.Models.MovementStateEnum.Go
                    Return Brushes.LimeGreen
                Case Zenletix.SpikemarkCore.Persistence.V2.Models.MovementStateEnum.Neutral
                    Return Brushes.Gray
                Case SpikemarkCore.Persistence.V2.Models.MovementStateEnum.Passive
                    Return Brushes.Black
                ' Unlisted states get the same gray as Neutral, so gray alone does not tell
                ' Neutral apart from them.
                Case Else
                    Return Brushes.Gray
            End Select
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace
