Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.Security
Imports System.Windows.Input

Imports Zenletix.Logging
Imports Zenletix.SpikemarkCore

Namespace Commands

    ''' <summary>
    ''' A command that is secured forcing subclasses to add security checks before performing critical tasks.
    ''' </summary>
    ''' <remarks></remarks>
    Public MustInherit Class SecuredCommand
        Inherits DisposableCommand

#Region "MustOverride"

        ''' <summary>
        ''' Gets the Name of this command.
        ''' </summary>
        Protected MustOverride ReadOnly Property Name As String

        ''' <summary>
        ''' Checks whether the command is executable within the current context.
        ''' </summary>
        ''' <param name="parameter">Data used by the command.</param>
        ''' <returns>True if this command can be executed; otherwise, false.</returns>
        ''' <remarks></remarks>
        Protected MustOverride Function SecureCanExecute(parameter As Object) As Boolean


        ''' <summary>
        ''' Executes the MVC 
        ''' </summary>
        ''' <param name="parameter">Data used by the command.</param>
        ''' <remarks></remarks>
        Protected MustOverride Sub SecureExecute(parameter As Object)

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Re-queries CanExecute when the user changes, when any AuthProvider property changes, and
        ''' on WPF's general requery. Dispose removes these same three handlers, so keep both lists
        ''' in step.
        ''' </summary>
        Public Sub New()
            AddHandler AuthProvider.Instance.UserChanged, AddressOf RaiseCanExecuteChanged
            AddHandler CommandManager.RequerySuggested, AddressOf RaiseCanExecuteChanged
            AddHandler AuthProvider.Instance.PropertyChanged, AddressOf HandleAuthProviderPropertyChanged
        End Sub

#Region "Handles Security Checks"

        Public Overrides Function CanExecute(param As Object) As Boolean
            Try
                ' An UnauthorizedAccessException here only disables the command. Any other
                ' exception propagates.
                Return SecureCanExecute(param)

            Catch ex As UnauthorizedAccessException
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Redirects to the secured execute method when the user is authenticated.
        ''' Otherwise we will display a message to the user that they do not have access.
        ''' 
        ''' NOTE: this should never have to happen since the CanExecute stops this method from
        ''' being called.
        ''' </summary>
        ''' <param name="param">Data used by the command.</param>
        ''' <remarks></remarks>
        Public Overrides Sub Execute(param As Object)
            Try
                ' Only UnauthorizedAccessException is handled. It is logged with the current
                ' user's name and reported to the user. Other exceptions propagate to the caller.
                SecureExecute(param)

            Catch ex As UnauthorizedAccessException

                'NOTE: This should never happen
                ActivityLog.LogWarn(Name, _
                                    String.Format("{0} not authorized", AuthProvider.Instance.CurrentPrincipal.Identity.Name))

                ' The message box goes through the dispatcher rather than being shown on the
                ' calling thread.
                GetADispatcher().Invoke(Sub() MsgBox("You are not authorized to perform this action.", MsgBoxStyle.Exclamation, "Unauthorized"))
            End Try
        End Sub

#End Region

#Region "AuthProvider Event Handlers"

        ''' <summary>
        ''' Every property change triggers a requery, whichever property changed.
        ''' </summary>
        Private Sub HandleAuthProviderPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            RaiseCanExecuteChanged(Nothing, Nothing)
        End Sub

#End Region

#Region "IDisposable"
        ''' <summary>
        ''' Without this call the command stays subscribed to all three events.
        ''' </summary>
        Public Overrides Sub Dispose()
            RemoveHandler AuthProvider.Instance.UserChanged, AddressOf RaiseCanExecuteChanged
            RemoveHandler CommandManager.RequerySuggested, AddressOf RaiseCanExecuteChanged
            RemoveHandler AuthProvider.Instance.PropertyChanged, AddressOf HandleAuthProviderPropertyChanged
        End Sub
#End Region

#End Region

    End Class
End Namespace
