' Decides whether a drive reset control is enabled. It first needs the base IsConnectedConverter
' to report a connected, non-simulated link from values 0 and 1. It then accepts either of two
' conditions. The first is the drive-detected and drive-idle checks on values 2 and 3 together.
' The second is a motor in values(4) whose hardware can reset while the state in values(5) is a
' faulted state.
Imports System.Globalization
Imports System.Windows.Data
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.MotorStates

Namespace Converters
Public Class DriveResetConverter
    Inherits IsConnectedConverter
    Implements IMultiValueConverter

    Public Overloads Function Convert(ByVal values() As Object,
                                      targetType As Type,
                                      parameter As Object,
                                      ByVal culture As CultureInfo) _
        As Object Implements IMultiValueConverter.Convert
        If CBool(MyBase.Convert(values, targetType, parameter, culture)) = True Then
            ' New helper converters are made on each call; they hold no state between calls.
            Dim driveDetected As New DriveDetectedConverter()
            Dim driveNotIdle As New DriveIdleConverter()
            Dim motor = TryCast(values(4), Motor)

            ' DriveDetectedConverter and DriveIdleConverter both return False for any input, so
            ' this And is False and a True result comes only from the fault branch.
            If (driveDetected.Convert(values(2), targetType, parameter, culture)) = True And (driveNotIdle.Convert(values(3), targetType, parameter, culture) = True) Then
                Return True
            ElseIf motor IsNot Nothing AndAlso motor.HardwareInfo.CanReset AndAlso TypeOf values(5) Is FaultedStateBase Then
                Return True
            End If
        End If
        Return False
    End Function

    Public Overloads Function ConvertBack(ByVal value As Object,
                                                    ByVal targetTypes() As Type,
                                                    ByVal parameter As Object,
                                                    ByVal culture As CultureInfo) _
        As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
End Namespace
