' Base for commands that raise CanExecuteChanged on the application's dispatcher, falling back to
' the calling thread's dispatcher when there is no application object. Subclasses supply Execute
' and CanExecute and call RaiseCanExecuteChanged when their conditions change.
Imports System.Windows.Input
Imports System.Windows
Imports System.Windows.Threading

Namespace Commands
Public MustInherit Class BaseCommand : Implements System.Windows.Input.ICommand

    Public Shared Function GetADispatcher() As Dispatcher
        If My.Application IsNot Nothing Then
            Return My.Application.Dispatcher
        Else
            Return Dispatcher.CurrentDispatcher
        End If
        
    End Function

    Protected Sub RaiseCanExecuteChanged(Optional ByVal sender As Object = Nothing, Optional ByVal e As EventArgs = Nothing)
        ' Invoke is synchronous, so the caller waits until every handler has run on the dispatcher
        ' thread.
        GetADispatcher.Invoke(Sub() RaiseEvent CanExecuteChanged(sender, e))
    End Sub

    Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

    'Executes the commands
    Public MustOverride Sub Execute(ByVal param As Object) Implements System.Windows.Input.ICommand.Execute

    'Determines whether the command can execute.
    Public MustOverride Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute

End Class
End Namespace
