' Lets the user pick a show file and load it into the existing show, then tries to reconnect all
' stagehands. SecureExecute first stops outgoing messages on three communication connections. It
' then resolves unsaved changes and shows the file dialog. DisplayOpenDlg closes every window
' except the main one and hands the chosen path to OpenFileWithName. That method is public, so a
' file can also be opened by name without the dialog. Loading goes through a Disk bound to the
' show, which is given a list of settings handlers, and any exception in the load-and-connect
' sequence is logged and reported in one error box.
Imports System.IO
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Markup
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkCore.Persistence
Imports Zenletix.SpikemarkCore.ShowControlOutput
Imports Zenletix.SpikemarkWeb

Imports Zenletix.SpikemarkWPF.Models.Persistence
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace Commands.FileCommands


    Public Class OpenCommand
        Inherits BaseFileCommand
        Dim _stagehandSelectionManager As IStagehandSelectionManager

        ''' <summary>
        ''' The selection manager is stored at construction. The show and stagehand list go to the
        ''' base for use as _show and _stagehandSource.
        ''' </summary>
        Public Sub New(show As Show, stagehandSelectionManager As IStagehandSelectionManager, stagehandSource As ZENLETIX.DataStructures.UniqueObservableList(Of StagehandVM))
            MyBase.New(show, stagehandSource)
            _stagehandSelectionManager = stagehandSelectionManager
        End Sub

        Private _name As String = "Open"
        Protected Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        ''' <summary>
        ''' Same rule as New: opening is blocked while IsConnectingToAll is True.
        ''' </summary>
        Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
            Return Not _show.Stagehands.IsConnectingToAll
        End Function


        <AuthorizationAspect(PermissionName:="Open")>
        Protected Overrides Sub SecureExecute(parameter As Object)
            ' DirectCast throws if a controller is not a BaseCommunicationController. All three
            ' connections are stopped before the save prompt, whatever the user then picks.
            DirectCast(_show.WatchoutController, BaseCommunicationController).Connection.StopSendingMessages()
            DirectCast(_show.UDPController, BaseCommunicationController).Connection.StopSendingMessages()
            DirectCast(_show.PSNController, BaseCommunicationController).Connection.StopSendingMessages()
            ' OrElse short-circuits, so the save dialog appears only for a dirty show, and a False
            ' result skips the open dialog.
            If _show.IsDirty = False OrElse HandleDirtyShow() Then
                DisplayOpenDlg()
            End If
        End Sub

        Private Sub DisplayOpenDlg()
            Dim dlg As Microsoft.Win32.OpenFileDialog

            dlg = New Microsoft.Win32.OpenFileDialog
            dlg.Filter = "Brararen Files (*.avs)|*.avs|All Files (*.*)|*.*"
            ' ShowDialog returns a nullable Boolean. A Nothing result makes the whole condition
            ' Nothing, which If treats as False, so only an explicit True opens the file.
            If Not dlg.ShowDialog = False Then
                ' Logging and window closing happen only after a file was chosen, so cancelling
                ' the dialog leaves all windows open.
                ActivityLog.LogInfo(Me, "Executed")
                For Each item In My.Application.Windows
                    CloseAnyButMainWindow(item)
                Next
                OpenFileWithName(dlg.FileName)
            End If
        End Sub

        ''' <summary>
        ''' Returns False on Cancel, or when the show still has no file after Save (Save As was
        ''' cancelled). Unlike New, this does not clear the show, because loading replaces it. Any
        ''' result other than Cancel or Discard saves.
        ''' </summary>
        Private Function HandleDirtyShow() As Boolean
            Dim dialog As SaveChangesDialog = New SaveChangesDialog
            dialog.ShowDialog()
            If dialog.SaveResult = SaveChangesDialog.SaveChanges.Cancel Then
                Return False
            ElseIf (dialog.SaveResult = SaveChangesDialog.SaveChanges.Discard) Then
                Return True
            End If

            Dim save As New SaveCommand(_show, _stagehandSource)
            ' When SaveCommand cannot execute, SaveAsCommand runs instead. The FileName check
            ' afterwards is what catches a cancelled Save As.
            If (save.CanExecute(Nothing)) Then
                save.Execute(Nothing)
            Else
                Dim saveAs As New SaveAsCommand(_show, _stagehandSource)
                saveAs.Execute(Nothing)
            End If
            If String.IsNullOrEmpty(_show.FileName) Then Return False
            Return True
        End Function

        ''' <summary>
        ''' A Disk is built around the target show and loads into it. The settings list passes
        ''' window layout, web server and model persistence handlers to Disk.Load in that order. The
        ''' model handler is given the stagehand list.
        ''' </summary>
        Public Sub OpenFileWithName(filename As String)
            Try
                Dim disk As Disk
                disk = New Disk(filename, _show)
                Dim settings As New List(Of ISettings)

                Dim windowManager As New WindowLayoutManager
                settings.Add(windowManager)
                settings.Add(New WebServerPersistence)
                Dim modelPersistence As New ModelPersistenceManager(_stagehandSource)
                settings.Add(modelPersistence)

                ' If Load throws, the connect-all step is skipped and control goes straight to the
                ' error box below.
                disk.Load(settings)

                For Each w In My.Application.Windows
                    Dim sm As StageModelViewer = TryCast(w, StageModelViewer)
                    If sm IsNot Nothing Then
                    End If
                Next

                ' ConnectAllStagehandsCommand takes no arguments. When it cannot execute, only a
                ' log entry is written and the open still completes without an error.
                Dim connectAll As New ConnectAllStagehandsCommand
                If connectAll.CanExecute(Nothing) Then
                    connectAll.Execute(Nothing)
                Else
                    ActivityLog.LogInfo(Me, "Can't execute connect all")
                End If


            Catch ex As Exception
                ' Building the Disk, loading and connecting all end here on failure. The exception
                ' is logged and the user sees one generic message, whatever the cause.
                ActivityLog.LogException(ex)
                MessageBox.Show("The file was unable to be opened.  The file is possibly corrupted or an unsupported file format or it may be missing.", "File Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try

        End Sub

        ''' <summary>
        ''' Fixed label for the command object, distinct from the Name property.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return "Open Command"
        End Function
    End Class
End Namespace
