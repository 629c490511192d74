' Stops left-button releases on a ListBox's empty area from reaching the list. Setting the
' attached HandleEmptyClick flag to True on a ListBox subscribes its PreviewMouseLeftButtonUp
' event. The handler then hit-tests the pointer and marks the event handled whenever the hit is
' not inside a ListBoxItem. Targets that are not a ListBox are ignored.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Namespace Controls.Behaviors
Public Class ListBoxEmptyClickHandlingBehavior

    Public Shared ReadOnly HandleEmptyClickProperty As DependencyProperty = DependencyProperty.RegisterAttached("HandleEmptyClick", GetType(Boolean), GetType(ListBoxEmptyClickHandlingBehavior), New UIPropertyMetadata(False, New PropertyChangedCallback(AddressOf OnHandleEmptyClickChanged)))

    Public Shared Sub SetHandleEmptyClick(element As DependencyObject, value As Boolean)
        element.SetValue(HandleEmptyClickProperty, value)
    End Sub

    Public Shared Function GetHandleEmptyClick(element As DependencyObject) As Boolean
        Return element.GetValue(HandleEmptyClickProperty)
    End Function

    Private Shared Sub OnHandleEmptyClickChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim lb = TryCast(d, ListBox)

        If lb IsNot Nothing Then

            If e.NewValue Then
                AddHandler lb.PreviewMouseLeftButtonUp, AddressOf ListBox_PreviewMouseLeftButtonUp

            Else
                RemoveHandler lb.PreviewMouseLeftButtonUp, AddressOf ListBox_PreviewMouseLeftButtonUp

            End If
        End If
    End Sub

    Private Shared Sub ListBox_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        Dim lb = TryCast(sender, ListBox)

        If lb IsNot Nothing Then
            ' When nothing is hit, HitTest returns Nothing and the event passes through untouched.
            Dim hitTestResult = VisualTreeHelper.HitTest(lb, e.GetPosition(lb))

            If hitTestResult IsNot Nothing Then
                Dim item = ItemsControl.ContainerFromElement(lb, hitTestResult.VisualHit)

                ' ContainerFromElement walks up from the hit visual to its item container.
                ' Padding, borders or blank space below the last item therefore yield no
                ' ListBoxItem, and the release is swallowed before the bubbling handlers see it.
                If TypeOf item IsNot ListBoxItem Then
                    e.Handled = True
                End If
            End If
        End If
    End Sub
End Class
End Namespace
