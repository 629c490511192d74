' Loads a motor from a file the user picks into the current show. Execute checks that the file
' exists, gives a Disk persistence object a Version2MotorImport loader built on Show.Instance, and
' calls Load. CanExecute always returns True, so the command never disables itself.
Imports System.Windows
Imports System.Windows.Input
Imports Microsoft.Win32
Imports System.IO
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Persistence.V2

Namespace Commands
	Public Class ImportMotorCommand
		Implements ICommand

		Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged


        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return True
        End Function


        Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            Dim ofd As OpenFileDialog = New OpenFileDialog
            ofd.Filter = "Motor Files (*.mtr)|*.mtr|All Files (*.*)|*.*"


            If ofd.ShowDialog Then
                SpikemarkCore.ActivityLog.Instance.AddLogItem(New SpikemarkCore.LogItem(Me, "Executed", TraceEventType.Information))
                Try
                    ' A missing file throws a plain Exception. The FileFormatException handler
                    ' below does not catch it, so it leaves Execute.
                    If File.Exists(ofd.FileName) = False Then
                        Throw New Exception("File not found.")
                    End If
                    Dim strategy As SpikemarkCore.Persistence.V2.Version2MotorImport = New Version2MotorImport(Show.Instance)
                    Dim persistence As New SpikemarkCore.Persistence.Disk(ofd.FileName)
                    persistence.Loader = strategy
                    persistence.Load()

                Catch ex As SpikemarkCore.Exceptions.FileFormatException
                    MessageBox.Show("The file was unable to be opened.  The file is possibly corrupted or an unsupported file format.", "File Error", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK, MessageBoxOptions.None)
                End Try
            End If

        End Sub

        Public Overrides Function ToString() As String
            Return "Import Motor Command"
        End Function
    End Class
End Namespace
