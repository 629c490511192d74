' Combines three bound values into an enabled flag. It takes the inverse of the Boolean in
' values(0), the drive-idle check on values(1), and a check that the motor state in values(2) is
' not exactly DriveFault.
Imports System.Globalization
Imports System.Windows.Data
Imports Zenletix.SpikemarkCore.MotorStates

Namespace Converters
Public Class InverseBooleanAndDriveIdleConverter
    Implements IMultiValueConverter

    Public Function Convert(ByVal values() As Object,
                            ByVal targetType As Type,
                            ByVal parameter As Object,
                            ByVal culture As CultureInfo) _
        As Object Implements IMultiValueConverter.Convert
        Dim invertBool As New InverseBooleanConverter
        Dim driveNotIdle As New DriveIdleConverter
        ' values(2) must be a MotorState; Nothing passes the cast, but the GetType call below then
        ' throws.
        Dim motorState = CType(values(2), MotorState)
        ' And evaluates every operand, and since DriveIdleConverter returns False for any input,
        ' the result is False. The type test uses Is, so a subclass of DriveFault does not count
        ' as that fault.
        Return _
            invertBool.Convert(values(0), targetType, parameter, culture) And
            driveNotIdle.Convert(values(1), targetType, parameter, culture) And
            Not (motorState.GetType Is GetType(Zenletix.SpikemarkCore.MotorStates.DriveFault))
    End Function

    Public Function ConvertBack(ByVal value As Object,
                                ByVal targetTypes() As Type,
                                ByVal parameter As Object,
                                ByVal culture As CultureInfo) _
        As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
End Namespace
