Imports System.Globalization
Imports System.Windows.Data
Imports Zenletix.SpikemarkCore.Drive

Namespace Converters
''' <summary>
''' Turns a drive family value into the short label shown for a stagehand's drive; it only converts
''' one way.
''' </summary>
Public Class DriveModelNumberToStagehandConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object,
                            ByVal targetType As Type,
                            ByVal parameter As Object,
                            ByVal culture As CultureInfo) _
        As Object Implements IValueConverter.Convert

        ' The value is converted with CInt and read as a DriveFamilyEnum, so it must be numeric or
        ' an enum. Nothing becomes 0.
        Dim modelFamily As DriveFamilyEnum = CInt(value)
        If (modelFamily = DriveFamilyEnum.Sensing) Then
            Return "Sensing"
        ElseIf (modelFamily = DriveFamilyEnum.Undetectable) Then
            Return "Undetectable"
        ElseIf (modelFamily = DriveFamilyEnum.Apprentice) Then
            Return "Apprentice"
        Else
            ' Any family other than Sensing, Undetectable and Apprentice, including a number with
            ' no named member, is shown as "Pro", so adding a new family to the enum needs its own
            ' branch here.
            Return "Pro"
        End If

    End Function

    Public Function ConvertBack(ByVal value As Object,
                                ByVal targetType As Type,
                                ByVal parameter As Object,
                                ByVal culture As CultureInfo) _
        As Object Implements IValueConverter.ConvertBack
        ' Because ConvertBack throws, any binding that uses this converter must stay one-way.
        Throw New NotImplementedException
    End Function
End Class
End Namespace
