Imports System.ComponentModel
Imports System.Windows

Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkWPF.ViewModels

Namespace Commands
''' <summary>
''' Opens the stage dimension editor as a modal dialog, under the "Edit Stage Dims" permission.
''' </summary>
Public Class LaunchStageEditorCommand
    Inherits SecuredCommand


#Region "SMC_REGION_SAA"

    'All code in the region between the SMC REGION comments is protected; do not modify the protected regions.  Code before the SMC Region comments and after the end of SMC region section are not protected.
    Private _Name As String = "Edit Stage Dims"

    Protected Overrides ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    ''' <summary>
    ''' Evaluates if the actions taken can be run.
    ''' </summary>
    ''' <param name="parameter">Not used here</param>
    ''' <returns>true if it can run, false if not</returns>
    Protected Overrides Function SecureCanExecute(ByVal parameter As Object) As Boolean
        ' The command is always enabled here. The permission is checked at execution through the
        ' aspect on SecureExecute.
        Return True
    End Function

    ''' <summary>
    ''' Execute the action of showing the stage editor dialog
    ''' </summary>
    ''' <param name="parameter">The parameter used in the execution. Ignored here</param>
    <AuthorizationAspect(PermissionName:="Edit Stage Dims")>
    Protected Overrides Sub SecureExecute(ByVal parameter As Object)
        Dim stageEdit As New StageEditorDialog
        ' Setting the owner keeps the dialog above the main window. ShowDialog then blocks until
        ' the editor closes.
        stageEdit.Owner = Application.Current.MainWindow
        stageEdit.ShowDialog()
    End Sub

#End Region

    'All code between here and the end is not in a protected region.

End Class
End Namespace
