' Lets the user pick one or more motor files and loads each into the show through a version 2
' motor importer. CanExecute puts a run-only block in front of the base file command's check, and
' SecureCanExecute returns True so nothing further narrows it. Files are loaded one at a time, in
' the order the dialog returns them, with a new Disk object for each.
Imports System.IO
Imports System.Windows
Imports Microsoft.Win32
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports ZENLETIX.DataStructures
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Exceptions
Imports Zenletix.SpikemarkCore.Persistence
Namespace Commands.FileCommands
Public Class ImportMotorCommand : Inherits BaseFileCommand
    Public Sub New(ByVal show As Show, ByVal stagehandSource As UniqueObservableList(Of StagehandVM))
        MyBase.New(show, stagehandSource)
    End Sub

    Protected Overrides ReadOnly Property Name As String = "Import Motor"

#Region "ICommand Implementation"
    Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
        If _show.RunOnlyMode Then Return False

        Return MyBase.CanExecute(parameter)
    End Function

    ''' <summary>
    ''' CanExecute above adds the run-only check to this.
    ''' </summary>
    Protected Overrides Function SecureCanExecute(ByVal parameter As Object) As Boolean
        Return True
    End Function

    Protected Overrides Sub SecureExecute(ByVal parameter As Object)
        Dim opnFileDialog As New OpenFileDialog
        opnFileDialog.Filter = "Motor Files (*.mtr)|*.mtr"
        opnFileDialog.Multiselect = True
        Dim result = opnFileDialog.ShowDialog
        ' Cancelling the dialog returns before anything is logged or loaded.
        If Not result Then
            Return
        End If
        ActivityLog.Instance.AddLogItem(New LogItem(Me, "Executed", TraceEventType.Information))

        Try
            For Each fileName In opnFileDialog.FileNames
                ' A missing file throws and ends the loop. Files earlier in the selection remain
                ' loaded.
                If Not File.Exists(fileName) Then
                    Throw New System.Exception("File not found.")
                End If

                Dim lder As New Disk(fileName)
                lder.Loader = New V2.Version2MotorImport(_show)
                lder.Load()
            Next
        Catch ex As SpikemarkCore.Exceptions.FileFormatException
            ' A format error shows one message and stops the loop. For example, with three files
            ' selected and the second one corrupt, the first is loaded and the third is never
            ' tried.
            MessageBox.Show("The file was unable to be opened.  The file is possibly corrupted or an unsupported file format.", "File Error", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK, MessageBoxOptions.None)
        End Try


    End Sub
#End Region

    Public Overrides Function ToString() As String
        Return "Import Motor Command"
    End Function


End Class
End Namespace
