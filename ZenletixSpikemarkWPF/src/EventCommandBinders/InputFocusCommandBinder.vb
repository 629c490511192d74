' Lets XAML bind commands to an element's GotFocus and LostFocus events through attached
' properties. Each command property's change callback keeps one static handler subscribed while a
' command is set. The two sides behave differently: GotFocus checks CanExecute and passes the
' separate GotFocusCommandParameter value, while LostFocus skips CanExecute and passes the
' RoutedEventArgs.
Imports System.Windows
Imports System.Windows.Input

Namespace EventCommandBinders

    Public Class InputFocusCommandBinder

#Region "GotFocusCommand"

        Public Shared ReadOnly GotFocusCommandProperty As DependencyProperty = _
            DependencyProperty.RegisterAttached("GotFocusCommand", GetType(ICommand), GetType(InputFocusCommandBinder), _
            New PropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf OnGotFocusCommandChanged)))

        Public Shared Sub SetGotFocusCommand(ByVal d As DependencyObject, ByVal value As ICommand)
            d.SetValue(GotFocusCommandProperty, value)
        End Sub

        Public Shared Function GetGotFocusCommand(ByVal d As DependencyObject) As ICommand
            Return d.GetValue(GotFocusCommandProperty)
        End Function

        ''' <summary>
        ''' Removing before adding keeps one subscription per element, and setting Nothing leaves
        ''' the element unsubscribed. Elements that are not UIElements are ignored.
        ''' </summary>
        Private Shared Sub OnGotFocusCommandChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            Dim element = TryCast(d, UIElement)
            If element Is Nothing Then Return

            RemoveHandler element.GotFocus, AddressOf OnGotFocus
            If e.NewValue IsNot Nothing Then
                AddHandler element.GotFocus, AddressOf OnGotFocus
            End If
        End Sub

#End Region


#Region "GotFocusCommandParameter"

        ''' <summary>
        ''' Has no change callback, so it never affects the subscription. It is read when focus
        ''' arrives, so updating it changes only later focus events.
        ''' </summary>
        Public Shared ReadOnly GotFocusCommandParameterProperty As DependencyProperty = _
            DependencyProperty.RegisterAttached("GotFocusCommandParameter", GetType(Object), GetType(InputFocusCommandBinder), _
            New PropertyMetadata(Nothing))

        Public Shared Sub SetGotFocusCommandParameter(ByVal d As DependencyObject, ByVal value As Object)
            d.SetValue(GotFocusCommandParameterProperty, value)
        End Sub

        Public Shared Function GetGotFocusCommandParameter(ByVal d As DependencyObject) As Object
            Return d.GetValue(GotFocusCommandParameterProperty)
        End Function

        ''' <summary>
        ''' GotFocus bubbles, so this also runs when a descendant of the element takes focus. The
        ''' command and parameter are always read from the element holding them.
        ''' </summary>
        Private Shared Sub OnGotFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Dim dObj = TryCast(sender, DependencyObject)
            If dObj Is Nothing Then Return

            Dim cmd As ICommand = GetGotFocusCommand(dObj)
            Dim parameter As Object = GetGotFocusCommandParameter(dObj)
            ' When CanExecute returns False for the parameter, nothing happens and no error is
            ' raised.
            If cmd IsNot Nothing AndAlso cmd.CanExecute(parameter) Then
                cmd.Execute(parameter)
            End If
        End Sub

#End Region

#Region "LostFocusCommand"

        ''' <summary>
        ''' Defaults to Nothing, and as with GotFocusCommand, only setting a command hooks
        ''' LostFocus.
        ''' </summary>
        Public Shared ReadOnly LostFocusCommandProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("LostFocusCommand", GetType(ICommand), GetType(InputFocusCommandBinder),
            New PropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf OnLostFocusCommandChanged)))

        Public Shared Sub SetLostFocusCommand(ByVal d As DependencyObject, ByVal value As ICommand)
            d.SetValue(LostFocusCommandProperty, value)
        End Sub

        Public Shared Function GetLostFocusCommand(ByVal d As DependencyObject) As ICommand
            Return d.GetValue(LostFocusCommandProperty)
        End Function

        Private Shared Sub OnLostFocusCommandChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            Dim element = TryCast(d, UIElement)
            If element Is Nothing Then Return

            RemoveHandler element.LostFocus, AddressOf OnLostFocus
            If e.NewValue IsNot Nothing Then
                AddHandler element.LostFocus, AddressOf OnLostFocus
            End If
        End Sub

        ''' <summary>
        ''' Unlike OnGotFocus, this uses no parameter property, skips CanExecute, and hands the
        ''' command the event args.
        ''' </summary>
        Private Shared Sub OnLostFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Dim dObj = TryCast(sender, DependencyObject)
            If dObj Is Nothing Then Return

            Dim cmd As ICommand = GetLostFocusCommand(dObj)
            If cmd IsNot Nothing Then cmd.Execute(e)
        End Sub

#End Region

    End Class

End Namespace
