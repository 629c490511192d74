' Writes each selected motor to its own .mtr file in a folder the user picks, using a version 2
' motor exporter, and then reports how many files were written. Availability combines the base
' motor command's check with the authorization provider's IsNotRunOnlyMode flag. A property-change
' handler on the provider raises CanExecuteChanged when that flag changes, so bound controls
' update. SecureCanExecute returns True, leaving the gating to CanExecute.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Forms
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Persistence

Namespace Commands.StagehandCommands
Public Class ExportMotorCommand : Inherits BaseMotorCommand
    Private ReadOnly _authProvider As IAuthorizationProvider

    Public Sub New(ByVal authProvider As IAuthorizationProvider, ByVal selectionManager As IStagehandSelectionManager)
        MyBase.New(selectionManager)
        _authProvider = authProvider
        ' The provider must also implement INotifyPropertyChanged, or this cast fails during
        ' construction.
        AddHandler CType(_authProvider, INotifyPropertyChanged).PropertyChanged, AddressOf HandleAuthPropertyChanged
    End Sub

    Protected Overrides ReadOnly Property Name As String = "Export Motor"

#Region "ICommand Implementation"
    Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
        Dim ret As Boolean
        If Not MyBase.CanExecute(parameter) Then
            ret = False
        Else
            ret = _authProvider.IsNotRunOnlyMode
        End If

        Return ret
    End Function

    ''' <summary>
    ''' CanExecute above adds the run-only check to this.
    ''' </summary>
    Protected Overrides Function SecureCanExecute(ByVal parameter As Object) As Boolean
        Return True
    End Function

    Protected Overrides Sub SecureExecute(ByVal parameter As Object)
        Dim dialog As New FolderBrowserDialog()
        dialog.Description = "Select a folder to store the exported motor files. Any existing files with matching motor names will be overwritten."
        dialog.ShowNewFolderButton = True

        ' Any result other than OK ends the command here with nothing written.
        If Not dialog.ShowDialog() = DialogResult.OK Then Return

        Dim exportCount As Integer = 0

        For Each stageHand In SelectionManager.SelectedStagehands
            ' Selected stagehands that are not motor view models are skipped and not counted. With
            ' two motors and one other stagehand selected, two files are written and the message
            ' reports 2.
            Dim motorVm = TryCast(stageHand, MotorVM)
            If motorVm IsNot Nothing Then
                Dim motor = CType(motorVm.BackingStagehand, Motor)

                ActivityLog.Instance.AddLogItem(New LogItem(Me, "Executed", TraceEventType.Information))
                ' The file name is the motor's name plus .mtr. Two selected motors with the same
                ' name therefore write to the same path, and the file left behind is the later
                ' motor's.
                Dim ldr As New Disk($"{dialog.SelectedPath}{Path.DirectorySeparatorChar}{motor.Name}.mtr") With {
                    .Saver = New V2.Version2MotorExport(motor)
                }

                ldr.Save()

                exportCount += 1
            End If
        Next

        MsgBox($"Exported {exportCount} motor files to {dialog.SelectedPath}")
    End Sub

    Private Sub HandleAuthPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If e.PropertyName = "IsNotRunOnlyMode" Then
            ' IsNotRunOnlyMode is the only provider property that triggers a re-query. The base
            ' helper receives Nothing for both sender and arguments.
            RaiseCanExecuteChanged(Nothing, Nothing)
        End If
    End Sub
#End Region

    Public Overrides Function ToString() As String
        Return "Export Motor Command"
    End Function
End Class
End Namespace
