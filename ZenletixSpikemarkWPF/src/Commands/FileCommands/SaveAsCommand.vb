Imports System.Windows
Imports Microsoft.Win32
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkCore.Persistence
Imports Zenletix.SpikemarkWeb
Imports Zenletix.SpikemarkWPF.Models.Persistence
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports ZENLETIX.DataStructures

Namespace Commands.FileCommands
''' <summary>
''' Saves the show to a file the user picks, then makes that file the show's current file name.
''' </summary>
Public Class SaveAsCommand
    Inherits BaseFileCommand


#Region "SMC_REGION_SAA"

    'All code in the region between the SMC REGION comments is protected; do not modify the protected regions.  Code before the SMC Region comments and after the end of SMC region section are not protected.
    Private _Name As String = "Save As"

    Protected Overrides ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    ''' <summary>
    ''' provides logic to determine if the command will actually execute.
    ''' </summary>
    ''' <param name="parameter">The command parameter</param>
    ''' <returns>True if the command can execute, otherwise returns False</returns>
    Protected Overrides Function SecureCanExecute(ByVal parameter As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Execute the command
    ''' </summary>
    ''' <param name="parameter">The command parameter</param>
    <AuthorizationAspect(PermissionName:="Save As")>
    Protected Overrides Sub SecureExecute(ByVal parameter As Object)
        Dim sdg As New SaveFileDialog()

        sdg.Filter = "Brararen Files (*.avs)|*.avs"

        Dim res = sdg.ShowDialog

        ' Cancelling the dialog returns before anything is logged or written, and the show keeps
        ' its old file name.
        If res = False Then Return

        ActivityLog.LogInfo(Me,"Executed")

        Dim dp As New Disk(sdg.FileName, _show)
        Dim settingsList As New List(Of ISettings)

        settingsList.Add(New WindowLayoutManager)
        settingsList.Add(New WebServerPersistence)
        ' This settings list must stay the same as the one in SaveCommand.Save, or Save and Save
        ' As would write different content.
        settingsList.Add(New ModelPersistenceManager(_stagehandSource))

        dp.Save(settingsList)
        ' The new file name is set only after dp.Save returns, so if the save throws, the show
        ' keeps its previous name.
        _show.FileName = sdg.FileName
    End Sub

#End Region

    'All code between here and the end is not in a protected region.

    Public Sub New(ByVal show As Show, ByVal stagehandSource As UniqueObservableList(Of StagehandVM))
        MyBase.New(show, stagehandSource)
    End Sub

    Public Overrides Function toString() As String
        Return "Save As Command"
    End Function
End Class
End Namespace
