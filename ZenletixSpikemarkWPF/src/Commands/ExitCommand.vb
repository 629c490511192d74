Imports Zenletix.SpikemarkWPF.Commands.FileCommands
Imports Zenletix.SpikemarkCore
Imports ZENLETIX.Logging

Namespace Commands
''' <summary>
''' Exits the application. It picks a save or confirm flow from the show's dirty flags and run-only
''' mode, then disconnects everything before shutting down.
''' </summary>
Public Class ExitCommand
    Inherits BaseFileCommand

    ''' <summary>
    ''' Constructor for the exit command
    ''' </summary>
    ''' <param name="show">The show to reference</param>
    ''' <param name="stagehandSource">The stagehands to reference</param>
    ''' <remarks>The show and stagehand source must be the same as those used in the stagehand view model</remarks>
    Public Sub New(ByVal show As SpikemarkCore.Show, ByVal stagehandSource As ZENLETIX.DataStructures.UniqueObservableList(Of ViewModels.Stagehands.StagehandVM))
        MyBase.New(show, stagehandSource)
    End Sub

    Private _Name As String = "Exit Spikemark"
    Protected Overrides ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    ''' <remarks>Don't check file system permissions.</remarks>
    Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
        Return CanExit(parameter)
    End Function

    <SpikemarkCore.Auth.Aspects.AuthorizationAspect(PermissionName:="Exit Spikemark")>
    Protected Overrides Sub SecureExecute(parameter As Object)
        ActivityLog.LogInfo(Me, "Executed")
        ' Order matters here. IsDirty is tested before IsDirtyLog, so a show with both flags set
        ' takes scenario 1 or 2. RunOnlyMode only chooses the dialog variant.
        If _show.IsDirty And _show.RunOnlyMode Then
            ExitScenario1()
        ElseIf _show.IsDirty Then
            ExitScenario2()
        ElseIf _show.IsDirtyLog And _show.RunOnlyMode Then
            ExitScenario3()
        ElseIf _show.IsDirtyLog Then
            ExitScenario4()
        ElseIf _show.RunOnlyMode Then
            ExitScenario5()
        Else
            ExitScenario6()
        End If
    End Sub

    Private Sub ExitScenario1()
        ActivityLog.LogInfo(Me, "Exit 1")
        Dim saveDialog As New SaveandExitDialog()
        saveDialog.ShowDialog()
        ' Cancel, or Save with the Save As dialog cancelled, keeps the application running. Any
        ' other result exits, and the show is saved first only for Save.
        If saveDialog.SaveResult <> SaveandExitDialog.SaveChanges.Cancel Then
            If saveDialog.SaveResult = SaveandExitDialog.SaveChanges.Save Then
                SaveShow()
                If String.IsNullOrEmpty(_show.FileName) Then Return
            End If
            GracefulShutdown()
        End If
    End Sub

    Private Sub ExitScenario2()
        ActivityLog.LogInfo(Me, "Exit 2")
        Dim saveDialog As New SaveChangesDialog()
        saveDialog.ShowDialog()
        If saveDialog.SaveResult <> SaveChangesDialog.SaveChanges.Cancel Then
            If saveDialog.SaveResult = SaveChangesDialog.SaveChanges.Save Then
                SaveShow()
                If String.IsNullOrEmpty(_show.FileName) Then Return
            End If
            GracefulShutdown()
        End If
    End Sub

    Private Sub ExitScenario3()
        ActivityLog.LogInfo(Me, "Exit 3")
        Dim saveDialog As New AreYouSureDialog()
        saveDialog.ShowDialog()
        ' Only Exit continues. Cancel or any other result leaves the application running.
        Select Case saveDialog.SaveResult
            Case AreYouSureDialog.ExitChanges.Exitt
                SaveShow()
                GracefulShutdown()
            Case AreYouSureDialog.ExitChanges.Cancel
                Exit Select
        End Select
    End Sub

    Private Sub ExitScenario4()
        ActivityLog.LogInfo(Me, "Exit 4")
        ' Only the log is dirty and run-only mode is off, so the show is saved without asking.
        SaveShow()
        GracefulShutdown()
    End Sub

    Private Sub ExitScenario5()
        ActivityLog.LogInfo(Me, "Exit 5")
        Dim saveDialog As New AreYouSureDialog()
        saveDialog.ShowDialog()
        Select Case saveDialog.SaveResult
            Case AreYouSureDialog.ExitChanges.Exitt
                ' Nothing is dirty, so Exit here only confirms the exit. Nothing is written.
                GracefulShutdown()
            Case AreYouSureDialog.ExitChanges.Cancel
                Exit Select
        End Select
    End Sub

    Private Sub ExitScenario6()
        ActivityLog.LogInfo(Me, "Exit 6")
        GracefulShutdown()
    End Sub

    Private Sub SaveShow()
        Dim save As New SaveCommand(_show, _stagehandSource)
        ' Falls back to Save As whenever SaveCommand reports that it cannot execute. Save As runs
        ' without its own CanExecute check. A cancelled Save As leaves the file name empty, and
        ' a Save chosen in the save dialogs then stays running instead of shutting down.
        If save.CanExecute(Nothing) Then
            save.Execute(Nothing)
        Else
            Dim saveAs As New SaveAsCommand(_show, _stagehandSource)
            saveAs.Execute(Nothing)
        End If
    End Sub

    Protected Sub WrapUp()
        ' Outgoing message streams stop first, before any connection is torn down.
        _show.WatchoutController.Connection.StopSendingMessages()
        _show.UDPController.Connection.StopSendingMessages()
        _show.PSNController.Connection.StopSendingMessages()
        _show.OSCController.Connection.StopSendingMessages()
        MachineLibrary.MachineLibrary.Instance.SaveAsDefaultLibary()
        AppPreferences.Instance.SaveIsSimulating()

        _show.ShowstopperNet.Disconnect()

        ' Make sure we disconnect from all motors
        Dim group As MotorGroup
        ' Only stagehands that are motor groups are walked here. The motors inside each group are
        ' disconnected one by one.
        For Each stagehand As Stagehand In _show.Stagehands
            group = TryCast(stagehand, MotorGroup)

            If group IsNot Nothing Then
                For Each subStagehand As Stagehand In group.Motors
                    subStagehand.Connection.Disconnect()
                Next
            End If
        Next

        ' Must disconnect from currently connected motors
        Try
            _show.ClearShow()
        Catch
            ' We are shutting down - don't bother us at this point.
        End Try
    End Sub

    ''' <summary>
    ''' WrapUp must complete before Shutdown. Overrides should keep that order.
    ''' </summary>
    Protected Overridable Sub GracefulShutdown()
        WrapUp()
        ' Need to do this for more graceful shutdown (as opposed to Windows just killing the process)
        My.Application.Shutdown()
    End Sub

    Public Overrides Function ToString() As String
        Return "Exit Command"
    End Function

    ''' <summary>
    ''' Always true, so exiting is never blocked by the parameter.
    ''' </summary>
    Private Function CanExit(ByVal parameter As Object) As Boolean
        Return True
    End Function

End Class
End Namespace
