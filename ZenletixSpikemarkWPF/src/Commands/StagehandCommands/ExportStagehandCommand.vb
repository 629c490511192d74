' Exports every selected stagehand to its own .stgh file in a folder the user chooses, using the
' version 2 export format. The command is enabled whenever the selection is non-empty, and it
' re-checks this when the selection manager reports a SelectedStagehand change.
Imports System.ComponentModel
Imports Zenletix.SpikeMarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkCore.Persistence
Imports System.IO
Imports System.Windows.Forms
Imports Zenletix.SpikemarkCore.Persistence.V2
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace Commands.StagehandCommands
    Public Class ExportStagehandCommand
        Inherits SecuredCommand

        Private ReadOnly _selectionManager As ViewModels.IStagehandSelectionManager

        Private _Name As String = "Export Stagehand"

        Public Sub New(selectionManager As ViewModels.IStagehandSelectionManager)
            _selectionManager = selectionManager

            ' Only SelectedStagehand notifications are handled here, although CanExecute reads the
            ' count of SelectedStagehands.
            AddHandler _selectionManager.PropertyChanged, AddressOf SingleStagehandSelectionChanged

        End Sub

        Protected Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
            Return _selectionManager.SelectedStagehands.Count > 0
        End Function

        ''' <summary>
        ''' Execution is gated by the Axis Editor permission rather than by a permission matching
        ''' this command's Name.
        ''' </summary>
        <AuthorizationAspect(PermissionName:="Axis Editor")>
        Protected Overrides Sub SecureExecute(param As Object)
            Dim dialog As New FolderBrowserDialog()

            dialog.Description = "Select a folder to store the exported stagehand files. Any existing files with matching names will be overwritten."
            dialog.ShowNewFolderButton = True

            If dialog.ShowDialog() = DialogResult.OK Then
                Dim exportCount As Integer = 0
                Try
                    For Each stagehand As StagehandVM In _selectionManager.SelectedStagehands
                        ' One activity log entry is written per exported stagehand, not one per
                        ' command run.
                        ZENLETIX.Logging.ActivityLog.LogInfo(Me, "Executed")
                        ' The path is folder, separator, stagehand name and .stgh. For example,
                        ' folder C:\Exports and name Fly1 give C:\Exports\Fly1.stgh. Two
                        ' stagehands with the same name write to the same file, so the later one
                        ' replaces the earlier one while exportCount still counts both.
                        Dim stagehandFile = New Disk(String.Format("{0}{1}{2}.stgh", dialog.SelectedPath, Path.DirectorySeparatorChar, stagehand.Name)) With {
                            .Saver = New Version2StagehandExport(stagehand.BackingStagehand)}
                        stagehandFile.Save()
                        exportCount += 1
                    Next
                    MsgBox($"Exported {exportCount} stagehand files to {dialog.SelectedPath}")
                Catch ex As DirectoryNotFoundException
                    MsgBox($"{dialog.SelectedPath} was not found", MsgBoxStyle.Critical)
                End Try

            End If
        End Sub
        Private Sub SingleStagehandSelectionChanged(sender As Object, e As PropertyChangedEventArgs)
            'Make sure the property that changed was SelectedStagehandProperty on the SelectionManager
            If e.PropertyName = "SelectedStagehand" Then
                'Notify that the value returned from canExecute might have changed
                RaiseCanExecuteChanged(Me, Nothing)
            End If
        End Sub
    End Class

End Namespace
