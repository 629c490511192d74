Imports Zenletix.SpikemarkCore

Namespace Commands
''' <summary>
''' Imports stagehand setups from a saved show file. CanExecute always returns True and
''' CanExecuteChanged is never raised, so the command stays enabled.
''' </summary>
Public Class ImportStagehandsCommand
    Implements System.Windows.Input.ICommand

    Public Function CanExecute(parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
        Return True
    End Function

    Public Event CanExecuteChanged(sender As Object, e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

    Public Sub Execute(parameter As Object) Implements System.Windows.Input.ICommand.Execute
        'If the show is dirty, prompt to save before loading a new file, alerting the user that they
        'could lose data
        If Show.Instance.IsDirty Then
            Dim dlg = New SaveChangesDialog
            dlg.ShowDialog()

            'Handle the three cases: save, discard, cancel
            If dlg.SaveResult = SaveChangesDialog.SaveChanges.Discard Then
                DisplayOpenDlg()
            ElseIf (dlg.SaveResult = SaveChangesDialog.SaveChanges.Cancel) Then
                Return
            ElseIf (dlg.SaveResult = SaveChangesDialog.SaveChanges.Save) Then
                If BrararenCommands.Instance.SaveCmd.CanExecute(Nothing) Then 'Avoids the dialog if you do a new show
                    BrararenCommands.Instance.SaveCmd.Execute(Nothing)
                Else
                    BrararenCommands.Instance.SaveAsCmd.Execute(Nothing)
                End If

                ' The open dialog follows the save, so the file dialog only comes up once the save
                ' has run. A show that still has no file name was not saved (Save As was cancelled),
                ' so nothing is opened.
                If String.IsNullOrEmpty(Show.Instance.FileName) Then Return
                DisplayOpenDlg()
            End If
        Else
            DisplayOpenDlg()
        End If
    End Sub

    Private Sub DisplayOpenDlg()
        Dim dlg As New Microsoft.Win32.OpenFileDialog()
        dlg.Filter = "Brararen Files (*.avs)|*.avs|All Files (*.*)|*.*"
        ' ShowDialog returns a nullable Boolean. GetValueOrDefault treats Nothing as False, so
        ' only a confirmed choice continues.
        If dlg.ShowDialog.GetValueOrDefault Then
            ActivityLog.Instance.AddLogItem(New LogItem(Me, "Executed", TraceEventType.Information))
            'Pop all the stage model windows, a new file is to be opened
            For Each win As Object In My.Application.Windows
                If TypeOf win Is StageModelViewer Then
                    CType(win, StageModelViewer).Close()
                End If
            Next
            OpenFileWithName(dlg.FileName)
        End If
    End Sub


    Public Sub OpenFileWithName(ByVal filename As String)
        Try
            Dim disk As Persistence.Disk = New Persistence.Disk(filename)
            ' The loader has to be set before Load so the file is read as a stagehand import. It
            ' also takes the current simulating state.
            disk.Loader = New Persistence.V2.Version2StagehandImport()
            disk.Loader.IsSimulating = Show.Instance.CueSelectionManager.IsSimulating
            Dim settingsObjects As New List(Of Zenletix.SpikemarkCore.ISettings)
            settingsObjects.Add(New WindowLayoutManager())
            settingsObjects.Add(New Zenletix.SpikemarkWeb.WebServerPersistence())
            ' The settings objects are handed to Load so window layout and web server settings are
            ' read from the same file.
            disk.Load(settingsObjects)

            'this is an import, so set the filename to null because we will want to bring up the save dialog
            'instead of it saving straight to the existing file.
            Zenletix.SpikemarkCore.Show.Instance.FileName = Nothing
            ' Connecting only happens after Load returned without an exception. Any exception from
            ' loading or connecting ends in the single error message below.
            BrararenCommands.Instance.ConnectAllCmd.Execute(Nothing)

        Catch ex As Exception
            MessageBox.Show("The file was unable to be opened.  The file is possibly corrupted or an unsupported file format or it may be missing.", "File Error", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK, Nothing)
        End Try

    End Sub

    Public Overrides Function ToString() As String
        Return "Open Command"
    End Function
End Class
End Namespace
