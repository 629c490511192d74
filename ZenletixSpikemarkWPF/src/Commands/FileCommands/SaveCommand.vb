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
''' The Save File menu command
''' </summary>
Public Class SaveCommand
    Inherits BaseFileCommand


#Region "SMC_REGION_SAA"

    'All code in the region between the SMC REGION comments is protected; do not modify the protected regions.  Code before the SMC Region comments and after the end of SMC region section are not protected.
    Private _Name As String = "Save"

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
    <AuthorizationAspect(PermissionName:="Save")>
    Protected Overrides Sub SecureExecute(ByVal parameter As Object)

        ActivityLog.LogInfo(Me,"Executed")

        Dim doSaveAs As Boolean = False

        ' A show that has never been saved has no file name, so this falls through to Save As.
        If String.IsNullOrEmpty(_show.FileName) Then doSaveAs = True

        ' Only DirectoryNotFoundException is caught. If the stored file's folder no longer exists,
        ' the user picks a new location. Any other save error reaches the caller.
        Try
            If doSaveAs = False Then Save()
        Catch e As System.IO.DirectoryNotFoundException
            doSaveAs = True
        End Try

        If doSaveAs = True Then
            ' The new command is built on the same show and stagehand list, so Save As writes the
            ' same content a normal save would.
            Dim sac As New SaveAsCommand(_show, _stagehandSource)
            sac.Execute(Nothing)
        End If
    End Sub

#End Region

    'All code between here and the end is not in a protected region.

    Public Sub New(ByVal show As Show, ByVal stagehandSource As UniqueObservableList(Of StagehandVM))
        MyBase.New(show, stagehandSource)
        ' This handler is never removed, so the show keeps a reference to this command for as long
        ' as the show lives.
        AddHandler _show.PropertyChanged, AddressOf HandleShowChanged
    End Sub

    ''' <summary>
    ''' The actual save logic
    ''' </summary>
    Private Sub Save()

        ' This writes to the stored file name without asking. The settings list must match
        ' SaveAsCommand's list.
        Dim dp As New Disk(_show.FileName, _show)
        Dim settingsList As New List(Of ISettings)

        settingsList.Add(New WindowLayoutManager)
        settingsList.Add(New WebServerPersistence)
        settingsList.Add(New ModelPersistenceManager(_stagehandSource))

        dp.Save(settingsList)
    End Sub

    Private Sub HandleShowChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' A file name change, for example after Save As, makes bound controls query CanExecute
        ' again.
        If e.PropertyName = "FileName" Then RaiseCanExecuteChanged(Nothing, Nothing)
    End Sub

    Public Overrides Function toString() As String
        Return "Save Command"
    End Function
End Class
End Namespace
