Imports System
Imports System.Windows.Input

Namespace Commands
''' <summary>
''' Defines a command in a typical MVVM pattern.
''' </summary>
Public Class RelayCommand
    Implements ICommand
    Private ReadOnly _execute As Action(Of Object)
    Private ReadOnly _canExecute As Func(Of Object, Boolean)
    Private ReadOnly _canExecuteChanged As EventHandler

    ''' <summary>
    ''' Creates a new RelayCommand.
    ''' </summary>
    ''' <param name="execute">The method to be executed</param>
    ''' <param name="canExecute">Determines it the commend can execute. (Optional)</param>
    Public Sub New(ByVal execute As Action(Of Object), Optional ByVal canExecute As Func(Of Object, Boolean) = Nothing, Optional ByVal executeChanged As EventHandler = Nothing)
        Me._execute = execute
        Me._canExecute = canExecute

    End Sub

    Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

    ''' <summary>
    ''' With no canExecute delegate the command is always executable.
    ''' </summary>
    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
        Return _canExecute Is Nothing OrElse _canExecute(parameter)
    End Function

    Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
        Me._execute(parameter)
    End Sub

    ''' <summary>
    ''' Raises the CanExecuteChanged event.
    ''' </summary>
    Public Sub RaiseCanExecuteChanged()
        RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
    End Sub
End Class
End Namespace
