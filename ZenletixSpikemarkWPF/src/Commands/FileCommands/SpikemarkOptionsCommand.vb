Imports System.Windows.Input

Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth
Imports System.ComponentModel
Imports Zenletix.SpikemarkWPF.ViewModels
Imports ZENLETIX.Logging

Namespace Commands.FileCommands
''' <summary>
''' This command shows the Spikemark Options dialog
''' </summary>
Public Class SpikemarkOptionsCommand
    Implements ICommand


    ''' <summary>
    ''' This command implements ICommand directly instead of SecuredCommand, so no
    ''' AuthorizationAspect permission check applies. Run-only mode is the only gate.
    ''' </summary>
    Protected ReadOnly _authProvider As IAuthorizationProvider
    Private ReadOnly _pbManager As PlaybackManager

    Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged


#Region "SMC_REGION_SAA"

    'All code in the region between the SMC REGION comments is protected; do not modify the protected regions.  Code before the SMC Region comments and after the end of SMC region section are not protected.

    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
        ' The command is enabled only outside run-only mode.
        Return _authProvider.IsNotRunOnlyMode
    End Function

    ''' <summary>
    ''' Execute the command. Loads the form with its view model and shows it
    ''' </summary>
    ''' <param name="parameter">Not used here</param>
    Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
        Dim optionsViewModel As New SpikemarkOptionsViewModel(_pbManager)
        Dim form As New SpikemarkOptionsDialog

        form.DataContext = optionsViewModel
        ' ShowDialog blocks until the dialog closes. The log entry below is written after that,
        ' however the dialog was closed.
        form.ShowDialog()

        ActivityLog.LogInfo("Spikemark Options Command","Executed.")
    End Sub

    Private Sub RaiseCanExecuteChanged()
        RaiseEvent CanExecuteChanged(Me, New EventArgs)
    End Sub

#End Region

    'All code between here and the end is not in a protected region.

    Public Sub New(ByVal authProvider As IAuthorizationProvider, ByVal pbManager As PlaybackManager)
        _authProvider = authProvider
        _pbManager = pbManager
        ' authProvider must not be Nothing, because AddHandler would throw. The handler is never
        ' removed.
        AddHandler _authProvider.PropertyChanged, AddressOf HandleAuthPropertyChanged
    End Sub

    Private Sub HandleAuthPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If e.PropertyName = "IsNotRunOnlyMode" Then RaiseCanExecuteChanged()
    End Sub
End Class
End Namespace
