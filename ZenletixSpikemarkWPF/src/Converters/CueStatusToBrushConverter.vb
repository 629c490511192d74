' Colors a cue's movement state for display: red when out, blue when stopped, yellow when moving
' or not connected, green when ready for a cue, and gray for anything else.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media
Imports Zenletix.SpikemarkCore.Persistence.V2.Models

Namespace Converters
Public Class CueStatusToBrushConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object,
                            ByVal targetType As Type,
                            ByVal parameter As Object,
                            ByVal culture As CultureInfo) _
        As Object Implements IValueConverter.Convert

        ' value must be a MovementStateEnum or a number that converts to one; Nothing becomes the
        ' enum's zero value, whichever member that is.
        Dim cueState As MovementStateEnum = CType(value, MovementStateEnum)

        Dim brush As Brush

        Select Case cueState
            Case MovementStateEnum.Out
                brush = Brushes.Red
                Exit Select
            Case MovementStateEnum.Stopped
                brush = Brushes.Blue
                Exit Select
            ' Moving and not connected share yellow, so the color alone cannot tell them apart.
            Case MovementStateEnum.Moving, MovementStateEnum.NotConnected
                brush = Brushes.Yellow
                Exit Select
            Case MovementStateEnum.ReadyForCue
                brush = Brushes.Green
                Exit Select
            ' Values without a case, including numbers outside the enum, get gray.
            Case Else
                brush = Brushes.Gray
                Exit Select
        End Select

        Return brush
    End Function

    ''' <summary>
    ''' ConvertBack ignores its input and returns the gray brush, not a state.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Brushes.Gray
    End Function
End Class
End Namespace
