Imports System.Globalization
Imports System.Windows.Data
Imports Zenletix.SpikemarkCore

Namespace Converters

    ''' <summary>
    ''' Returns a Boolean, not a Visibility, so the target must accept True or False.
    ''' </summary>
    Public Class OldMovementStatusToTargetVisibleConverter
        Implements IMultiValueConverter

        Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
            ' Returns False for non-state inputs, such as an unset value while the binding is
            ' still resolving.
            If Not (TypeOf values(0) Is SpikemarkCore.Persistence.V2.Models.MovementStateEnum) Then Return False
            Dim s As SpikemarkCore.Persistence.V2.Models.MovementStateEnum = values(0)
            ' True only when the flag in values(1) is false and the state is not unloaded.
            ' values(1) must convert with CBool, and Or evaluates both sides.
            If CBool(values(1)) Or s = SpikemarkCore.Persistence.V2.Models.MovementStateEnum.unloaded Then Return False
            Return True
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
            Throw New NotImplementedException
        End Function

    End Class

End Namespace
