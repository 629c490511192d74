' Code-behind for one playback's panel that sends Go and Stop button clicks, and a double-click on
' the speed area, to the PlaybackControlVM held in DataContext. Each handler marks the event
' handled before calling the view model.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Zenletix.SpikemarkWPF.Commands.CueCommands
Imports Zenletix.SpikemarkWPF.ViewModels

Namespace Controls
Partial Public Class PlaybackControl
    Inherits UserControl

#Region " Private functions "

    ''' <summary>
    ''' DirectCast throws InvalidCastException when DataContext holds any other type.
    ''' </summary>
    Private Function VM() As PlaybackControlVM
        Return DirectCast(DataContext, PlaybackControlVM)
    End Function

#End Region

#Region " Setting Button Click Handler "

    Private Sub BtnGo_OnClick(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        VM().GoButtonClicked()
    End Sub

    Private Sub BtnStop_OnClick(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        VM().StopButtonClicked()
    End Sub

#End Region

    Private Sub GrdSpeed_OnMouseDoubleClick(sender As Object, e As RoutedEventArgs)
        Dim mea = TryCast(e, MouseButtonEventArgs)
        ' The handler receives plain RoutedEventArgs, so it checks for mouse arguments with
        ' ClickCount 2 before resetting Speed to 100.
        If mea IsNot Nothing AndAlso mea.ClickCount = 2 Then
            e.Handled = True
            VM().Speed = 100
        End If
    End Sub


End Class
End Namespace
