' Lets XAML bind commands to an element's Drop, DragEnter and DragLeave events through attached
' properties, with a second Drop property whose handler also runs for drops already marked
' handled. Setting a property subscribes one shared static handler to the element, and clearing it
' unsubscribes. When the event fires, the handler reads the command now attached to the sender and
' executes it with the DragEventArgs as its parameter. CanExecute is never consulted.
Imports System.Windows
Imports System.Windows.Input

Namespace EventCommandBinders
Public Class DragDropCommandBinder

#Region "Drop command"

    ''' <summary>
    ''' Defaults to Nothing. The change callback is what hooks the element's event, and it does
    ''' nothing for targets that are not UIElements.
    ''' </summary>
    Public Shared ReadOnly DropCommandProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("DropCommand", GetType(ICommand), GetType(DragDropCommandBinder),
            New PropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf OnDropCommandChanged)))

    Public Shared Sub SetDropCommand(ByVal d As DependencyObject, ByVal value As ICommand)
        d.SetValue(DropCommandProperty, value)
    End Sub

    Public Shared Function GetDropCommand(ByVal d As DependencyObject) As ICommand
        Return d.GetValue(DropCommandProperty)
    End Function

    Private Shared Sub OnDropCommandChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim element = TryCast(d, UIElement)
        If element Is Nothing Then Return

        ' Removing first keeps at most one subscription per element when the command is replaced,
        ' since adding the same static handler twice would run the command twice per drop.
        ' Removing a handler that was never added does nothing.
        RemoveHandler element.Drop, AddressOf OnDrop
        If e.NewValue IsNot Nothing Then
            AddHandler element.Drop, AddressOf OnDrop
        End If
    End Sub

    ''' <summary>
    ''' The command is read at drop time rather than captured at subscription, so changing the
    ''' command needs no resubscription. The sender is the element the handler was attached to.
    ''' </summary>
    Private Shared Sub OnDrop(ByVal sender As Object, ByVal e As DragEventArgs)
        Dim d = TryCast(sender, DependencyObject)
        If d Is Nothing Then Return
        Dim cmd As ICommand = GetDropCommand(d)
        If cmd IsNot Nothing Then cmd.Execute(e)
    End Sub

#End Region

#Region "Drop command - handled events, too"

    Public Shared ReadOnly DropCommandHandledEventsTooProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("DropCommandHandledEventsToo", GetType(ICommand), GetType(DragDropCommandBinder),
        New PropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf OnDropCommandHandledEventsTooChanged)))

    ''' <summary>
    ''' One cached delegate is passed to both AddHandler and RemoveHandler, so the removal matches
    ''' the earlier registration.
    ''' </summary>
    Private Shared ReadOnly DropHandledEventsTooHandler As New RoutedEventHandler(AddressOf OnDropHandledEventsToo)

    Public Shared Sub SetDropCommandHandledEventsToo(ByVal d As DependencyObject, ByVal value As ICommand)
        d.SetValue(DropCommandHandledEventsTooProperty, value)
    End Sub

    Public Shared Function GetDropCommandHandledEventsToo(ByVal d As DependencyObject) As ICommand
        Return d.GetValue(DropCommandHandledEventsTooProperty)
    End Function

    Private Shared Sub OnDropCommandHandledEventsTooChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim element = TryCast(d, UIElement)
        If element Is Nothing Then Return

        element.RemoveHandler(UIElement.DropEvent, DropHandledEventsTooHandler)
        ' Passing True registers for handled events too, so this command still runs after an
        ' earlier handler has set Handled on the drop. The plain DropCommand does not.
        If e.NewValue IsNot Nothing Then element.AddHandler(UIElement.DropEvent, DropHandledEventsTooHandler, True)
    End Sub

    Private Shared Sub OnDropHandledEventsToo(ByVal sender As Object, ByVal e As DragEventArgs)
        Dim d = TryCast(sender, DependencyObject)
        If d Is Nothing Then Return
        Dim cmd As ICommand = GetDropCommandHandledEventsToo(d)
        If cmd IsNot Nothing Then cmd.Execute(e)
    End Sub

#End Region

#Region "Drag enter command"

    ''' <summary>
    ''' This metadata overload sets only the change callback, so the default value is still Nothing,
    ''' as for DropCommand.
    ''' </summary>
    Public Shared ReadOnly DragEnterCommandProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("DragEnterCommand", GetType(ICommand), GetType(DragDropCommandBinder),
        New PropertyMetadata(New PropertyChangedCallback(AddressOf OnDragEnterCommandChanged)))

    Public Shared Sub SetDragEnterCommand(ByVal d As DependencyObject, ByVal value As ICommand)
        d.SetValue(DragEnterCommandProperty, value)
    End Sub

    Public Shared Function GetDragEnterCommand(ByVal d As DependencyObject) As ICommand
        Return d.GetValue(DragEnterCommandProperty)
    End Function

    Private Shared Sub OnDragEnterCommandChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim element = TryCast(d, UIElement)
        If element Is Nothing Then Return

        RemoveHandler element.DragEnter, AddressOf OnDragEnter
        If e.NewValue IsNot Nothing Then
            AddHandler element.DragEnter, AddressOf OnDragEnter
        End If
    End Sub

    ''' <summary>
    ''' Because DragEnter bubbles, this also runs when a drag enters a child element of the element
    ''' carrying the command.
    ''' </summary>
    Private Shared Sub OnDragEnter(ByVal sender As Object, ByVal e As DragEventArgs)
        Dim d = TryCast(sender, DependencyObject)
        If d Is Nothing Then Return
        Dim cmd As ICommand = GetDragEnterCommand(d)
        If cmd IsNot Nothing Then cmd.Execute(e)
    End Sub

#End Region

#Region "Drag leave command"

    Public Shared ReadOnly DragLeaveCommandProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("DragLeaveCommand", GetType(ICommand), GetType(DragDropCommandBinder),
        New PropertyMetadata(New PropertyChangedCallback(AddressOf OnDragLeaveCommandChanged)))

    Public Shared Sub SetDragLeaveCommand(ByVal d As DependencyObject, ByVal value As ICommand)
        d.SetValue(DragLeaveCommandProperty, value)
    End Sub

    Public Shared Function GetDragLeaveCommand(ByVal d As DependencyObject) As ICommand
        Return d.GetValue(DragLeaveCommandProperty)
    End Function

    Private Shared Sub OnDragLeaveCommandChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim element = TryCast(d, UIElement)
        If element Is Nothing Then Return

        RemoveHandler element.DragLeave, AddressOf OnDragLeave
        If e.NewValue IsNot Nothing Then
            AddHandler element.DragLeave, AddressOf OnDragLeave
        End If
    End Sub

    ''' <summary>
    ''' The command receives the DragEventArgs itself, not a view-model value, as its parameter.
    ''' </summary>
    Private Shared Sub OnDragLeave(ByVal sender As Object, ByVal e As DragEventArgs)
        Dim d = TryCast(sender, DependencyObject)
        If d Is Nothing Then Return
        Dim cmd As ICommand = GetDragLeaveCommand(d)
        If cmd IsNot Nothing Then cmd.Execute(e)
    End Sub

#End Region

End Class
End Namespace
