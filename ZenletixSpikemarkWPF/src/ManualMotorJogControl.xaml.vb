Imports System.Windows.Controls.Primitives

''' <summary>
''' Jog panel of the motor jog handlers. ManualJogVM.Control makes the handler its DataContext.
''' Dragging the speed slider's thumb runs the jog and releasing it ends the jog.
''' </summary>
Partial Public Class ManualMotorJogControl

    Private Sub OnJogStarted(sender As Object, e As DragStartedEventArgs)
        CType(DataContext, ViewModels.ManualJog.ManualJogVM).StartJog()
    End Sub

    ''' <summary>
    ''' EndJog sets the speed back to 0, which also returns the slider.
    ''' </summary>
    Private Sub OnJogCompleted(sender As Object, e As DragCompletedEventArgs)
        CType(DataContext, ViewModels.ManualJog.ManualJogVM).EndJog()
    End Sub

End Class
