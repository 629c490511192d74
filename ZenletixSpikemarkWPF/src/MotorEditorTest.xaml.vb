' Declares a parameterless delegate type and binds handlers, through Handles clauses, to clicks on
' the connect, disconnect, define-home, add-spike and remove-spike buttons and to mouse-down,
' mouse-up and value changes on the speed slider.
Imports System

Partial Public Class MotorEditorTest

    ''' <summary>
    ''' Any Sub with no parameters and no return value can be wrapped in this type.
    ''' </summary>
    Public Delegate Sub DispatcherDelegate()

#Region " Element Actions "
    Private Sub btnConnect_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnConnect.Click
    End Sub
    Private Sub btnDisconnect_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnDisconnect.Click
    End Sub
    Private Sub sldSpeed_MouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles sldSpeed.MouseDown
    End Sub
    Private Sub sldSpeed_MouseUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles sldSpeed.MouseUp
    End Sub
    ''' <summary>
    ''' The event arguments carry both OldValue and NewValue as Double.
    ''' </summary>
    Private Sub sldSpeed_ValueChanged(sender As System.Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Double)) Handles sldSpeed.ValueChanged
    End Sub
    Private Sub btnDefineHome_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnDefineHome.Click
    End Sub
    Private Sub btnAddSpike_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnAddSpike.Click
    End Sub
    Private Sub btnRemoveSpike_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnRemoveSpike.Click
    End Sub
#End Region

End Class
