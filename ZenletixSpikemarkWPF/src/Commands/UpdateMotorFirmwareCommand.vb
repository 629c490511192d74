' Runs a firmware update for the selected motor on a background worker and reports the outcome in
' message boxes. The command re-checks its enabled state whenever the show's selected stagehand
' changes, and it is enabled only for a motor whose hardware info is outdated. Execute first
' checks that the firmware file exists, then passes the path to the worker; DoWork runs the
' updater, and the completion handler turns the returned code into a message.
Imports Zenletix.SpikemarkCore
Imports System.IO
Imports System.ComponentModel

Namespace Commands
Public Class UpdateMotorFirmwareCommand
    Implements System.Windows.Input.ICommand

    Private _selectedStagehand As Stagehand

    Public Sub New()
        AddHandler Show.Instance.PropertyChanged, AddressOf ShowChanged
    End Sub

    Private Sub ShowChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName.Equals("SelectedStagehand") Then
            RaiseEvent CanExecuteChanged(Me, New EventArgs())
        End If
    End Sub

    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
        ' AndAlso short-circuits, so HardwareInfo is read only after the selection is known to be
        ' a Motor.
        Return Show.Instance.SelectedStagehand IsNot Nothing AndAlso TypeOf (Show.Instance.SelectedStagehand) Is Motor AndAlso Show.Instance.SelectedStagehand.HardwareInfo.Outdated
    End Function

    Public Event CanExecuteChanged(sender As Object, e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

    Public Sub Execute(parameter As Object) Implements System.Windows.Input.ICommand.Execute
        Dim filePath As String = Show.Instance.SelectedStagehand.HardwareInfo.CurrentFirmwarePath
        Dim bw As New ComponentModel.BackgroundWorker()
        AddHandler bw.DoWork, AddressOf updateWorkerDoWork
        AddHandler bw.RunWorkerCompleted, AddressOf updateWorkerCompleted

        ' The log entry is written before the file check, so it records the request even when the
        ' file is missing.
        ActivityLog.Instance.AddLogItem(New LogItem("Stagehand Editor", "Update Firmware Command sent to " & Show.Instance.SelectedStagehand.Name & " using firmware " & filePath, TraceEventType.Information))
        Try
            If Not IO.File.Exists(filePath) Then
                Throw New Exception("File not found")
            End If
            ' The path travels as the worker argument and is read back in DoWork through
            ' e.Argument.
            bw.RunWorkerAsync(filePath)
            MessageBox.Show("Firmware update started")
        Catch ex As Exception
            MessageBox.Show("The firmware file was unable to be opened.", "File Error", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK, Nothing)
        End Try



    End Sub

    Private Sub updateWorkerDoWork(sender As Object, e As DoWorkEventArgs)
        If TypeOf (Show.Instance.SelectedStagehand) Is Motor Then
            Dim m As Motor = CType(Show.Instance.SelectedStagehand, Motor)
            Dim updater As New MotorRabbitFirmwareUpdater(m, e.Argument.ToString())
            e.Result = updater.Update()
        End If
    End Sub


    Private Sub updateWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
        Dim message As String
        ' An exception thrown in DoWork arrives here as e.Error instead of propagating, and
        ' reading e.Result in that case would throw.
        If e.Error IsNot Nothing Then
            MessageBox.Show("There was a problem updating the firmware.  " & e.Error.Message)
            Return
        End If
        Dim returnCode = CInt(e.Result)
        ' Zero means success; any other code is shown in the message, so a return of 3 appears as
        ' "Result code: 3".
        If returnCode = 0 Then
            message = "Firmware update completed."
        Else
            message = String.Format("There was a problem updating the firmware.  Result code: {0}", returnCode)
        End If

        MessageBox.Show(message)
    End Sub

    Public Overrides Function ToString() As String
        Return "Update Motor Firmware Command"
    End Function
End Class
End Namespace
