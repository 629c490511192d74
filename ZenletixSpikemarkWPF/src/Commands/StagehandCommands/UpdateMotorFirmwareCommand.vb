' Starts a firmware update on the selected motor in the background and reports to the user through
' message boxes. The command is enabled only while the selected stagehand is a Motor whose
' hardware info is flagged Outdated. It re-raises CanExecuteChanged whenever the selection manager
' reports a new SelectedStagehand. Execution checks that the firmware file exists, then hands its
' path to a BackgroundWorker: DoWork picks an updater by hardware version, and the completion
' handler turns the result code into a message.
Imports System.Windows
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports System.ComponentModel
Imports Zenletix.SpikemarkCore.Auth
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports ZENLETIX.Logging

Namespace Commands.StagehandCommands
Public Class UpdateMotorFirmwareCommand
    Inherits SecuredCommand

    Dim _selectionManager As IStagehandSelectionManager

    Public Sub New(selectionManager As IStagehandSelectionManager)
        MyBase.New()
        _selectionManager = selectionManager
        ' Subscribing here keeps the enabled state in step with the selection, and
        ' SelectionChanged reacts only to SelectedStagehand changes.
        AddHandler _selectionManager.PropertyChanged, AddressOf SelectionChanged
    End Sub

    Private Sub SelectionChanged(sender As Object, e As PropertyChangedEventArgs)
        ' NameOf yields just "SelectedStagehand", so changes to any other property of the manager
        ' do not trigger a requery.
        If e.PropertyName.Equals(NameOf(_selectionManager.SelectedStagehand)) Then
            RaiseCanExecuteChanged(Nothing, Nothing)
        End If
    End Sub
    Private _Name As String = "Update Motor Firmware"
    Protected Overrides ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
        ' AndAlso short-circuits, so HardwareInfo is read only when a stagehand is selected and it
        ' is a Motor.
        If _selectionManager.SelectedStagehand IsNot Nothing AndAlso TypeOf (_selectionManager.SelectedStagehand.BackingStagehand) Is Motor AndAlso _selectionManager.SelectedStagehand.BackingStagehand.HardwareInfo.Outdated Then
            Return True
        End If
        Return False
    End Function

    <AuthorizationAspect(PermissionName:="Update Motor Firmware")>
    Protected Overrides Sub SecureExecute(parameter As Object)
        Dim fileName As String = _selectionManager.SelectedStagehand.BackingStagehand.HardwareInfo.CurrentFirmwarePath
        Dim worker As New BackgroundWorker()
        AddHandler worker.DoWork, AddressOf updateWorkerDoWork
        AddHandler worker.RunWorkerCompleted, AddressOf updateWorkerCompleted

        ActivityLog.LogInfo("Stagehand Editor", $"Update Firmware Command sent to {_selectionManager.SelectedStagehand.Name} using firmware {fileName}")
        Try
            ' A missing file is turned into an exception so that it reaches the same error message
            ' as a failure from RunWorkerAsync; in that case no work is started.
            If Not IO.File.Exists(fileName) Then
                Throw New Exception("File not found")
            End If
            worker.RunWorkerAsync(fileName)
            ' Confirms only that the worker was started; the real outcome arrives later through
            ' updateWorkerCompleted.
            MessageBox.Show("Firmware update started")
        Catch ex As Exception
            MessageBox.Show("The firmware file was unable to be opened.", "File Error", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK, MessageBoxOptions.None)
        End Try

    End Sub
    ''' <summary>
    ''' Runs on the worker thread and reads the selection again instead of using the one checked at
    ''' start, so it targets whatever is selected when the work runs.
    ''' </summary>
    Private Sub updateWorkerDoWork(sender As Object, e As DoWorkEventArgs)
        If TypeOf _selectionManager.SelectedStagehand.BackingStagehand Is Motor Then
            ' Declared As Object so that either updater type fits, which makes the Update call
            ' below late-bound.
            Dim updater As Object
            Dim targetMotor As Motor = DirectCast(_selectionManager.SelectedStagehand.BackingStagehand, Motor)
            ' For example, a motor reporting MajorHardwareVersion 5 gets
            ' MotorRabbitFirmwareUpdater, and version 6 or higher gets MotorArmFirmwareUpdater.
            If targetMotor.HardwareInfo.MajorHardwareVersion < 6 Then
                updater = New MotorRabbitFirmwareUpdater(targetMotor, e.Argument.ToString)
            Else
                updater = New MotorArmFirmwareUpdater(targetMotor, e.Argument.ToString)
            End If
            e.Result = updater.Update()
        End If
    End Sub
    Private Sub updateWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
        ' An exception thrown inside DoWork, such as from an updater, arrives here as e.Error.
        ' Reading e.Result in that case would rethrow, hence the early return.
        If e.Error IsNot Nothing Then
            MessageBox.Show($"There was a problem updating the firmware.  {e.Error.Message}")
            Return
        End If
        Dim result As Integer = e.Result
        Dim msg As String
        ' Zero means success. Any other code is shown as is; for example, a result of 3 yields
        ' "Result code: 3".
        If result = 0 Then
            msg = "The new firmware has been downloaded to the Stagehand. Please cycle power to the Stagehand to complete the upgrade."
        Else
            msg = $"There was a problem updating the firmware.  Result code: {result}"
        End If
        MessageBox.Show(msg)
    End Sub
    Public Overrides Function ToString() As String
        Return "Update Motor Firmware Command"
    End Function

End Class
End Namespace
