' Opens a show file, first offering to save unsaved changes. Execute stops outgoing messages on
' the WatchoutController and PSNController connections, resolves the save prompt, then calls
' DisplayOpenDlg. DisplayOpenDlg closes any StageModelViewer windows and passes the chosen path to
' OpenFileWithName. That method loads the file into Show.Instance with window-layout and
' web-server settings, then runs Connect All through BrararenCommands.Instance, so that instance
' must be set first.
Imports System.Windows
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore
Imports Microsoft.Win32

Namespace Commands
	Public Class OpenCommand
		Implements ICommand

		Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

		Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
			Return True
		End Function


		Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            ' Sending stops before any prompt, so it stays stopped even if the user cancels and no
            ' file is opened.
            Show.Instance.WatchoutController.Connection.StopSendingMessages()
            Show.Instance.PSNController.Connection.StopSendingMessages()

            If Show.Instance.IsDirty Then
                Dim saveChangedDialog As SaveChangesDialog = New SaveChangesDialog
                saveChangedDialog.ShowDialog()
                ' A cancelled prompt matches neither branch, which leaves the current show open.
                If saveChangedDialog.SaveResult = SaveChangesDialog.SaveChanges.Discard Then
                    DisplayOpenDlg()
                End If
                If saveChangedDialog.SaveResult = SaveChangesDialog.SaveChanges.SaveChanges Then
                    ' Save is tried first and Save As is the fallback. The open dialog follows
                    ' unless the show still has no file name (Save As was cancelled).
                    If BrararenCommands.Instance.SaveCmd.CanExecute(Nothing) Then
                        BrararenCommands.Instance.SaveCmd.Execute(Nothing)
                    Else
                        BrararenCommands.Instance.SaveAsCmd.Execute(Nothing)
                    End If

                    If String.IsNullOrEmpty(Show.Instance.FileName) Then Return
                    DisplayOpenDlg()
                End If
            Else
                DisplayOpenDlg()
            End If
        End Sub

        Private Sub DisplayOpenDlg()
            Dim toLoad As OpenFileDialog = New OpenFileDialog
            toLoad.Filter = "Brararen Files (*.avs)|*.avs|All Files (*.*)|*.*"
            If toLoad.ShowDialog Then
                SpikemarkCore.ActivityLog.Instance.AddLogItem(New SpikemarkCore.LogItem(Me, "Executed", TraceEventType.Information))
                ' Every open StageModelViewer is closed before the new file is loaded. Windows of
                ' other types stay open.
                For Each openWindow As Object In My.Application.Windows()
                    'Detect window types you want to close
                    'note that if you want to close any other windows, you should add elseif statements
                    If TypeOf openWindow Is StageModelViewer Then
                        DirectCast(openWindow, StageModelViewer).Close()
                    End If
                Next

                OpenFileWithName(toLoad.FileName)
            End If
        End Sub

        Public Sub OpenFileWithName(ByVal filename As String)
            Try
                ' The Disk object is built on the existing Show.Instance. Load also receives the
                ' WindowLayoutManager and WebServerPersistence settings objects.
                Dim persistence As New SpikemarkCore.Persistence.Disk(filename, Show.Instance)
                Dim settingsList As New List(Of SpikemarkCore.ISettings)
                settingsList.Add(New WindowLayoutManager)
                settingsList.Add(New Zenletix.SpikemarkWeb.WebServerPersistence)
                persistence.Load(settingsList)
                ' Connect All runs inside the Try, so a failure there also ends in the file error
                ' box. When it cannot run, only a log entry is written.
                If BrararenCommands.Instance.ConnectAllCmd.CanExecute(Nothing) Then BrararenCommands.Instance.ConnectAllCmd.Execute(Nothing) Else ActivityLog.Instance.AddLogItem(New LogItem(Me, "Can't execute connect all", TraceEventType.Information))
            Catch ex As Exception
                ' The exception is logged in full before the generic message, so its cause stays
                ' in the activity log.
                ActivityLog.Instance.LogException(ex)
                MessageBox.Show("The file was unable to be opened.  The file is possibly corrupted or an unsupported file format or it may be missing.", "File Error", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK, MessageBoxOptions.None)
            End Try
        End Sub

        Public Overrides Function ToString() As String
            Return "Open Command"
        End Function
	End Class
End Namespace
