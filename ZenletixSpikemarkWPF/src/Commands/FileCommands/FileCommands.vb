' Connects the file menu actions to WPF routed commands and implements two of those actions.
' FileCommands builds one command object per action around the shared show and stagehand list. It
' registers routed UI commands with key gestures and forwards each routed Execute and CanExecute
' event to the matching command object. ImportStagehandsCommand adds stagehands from files into
' the current show. NewFromShowCommand replaces the current show with one loaded from another show
' file, first offering to save unsaved changes. Both inherit BaseFileCommand and keep their logic
' in SecureCanExecute and SecureExecute.
Imports System.Windows
Imports System.Windows.Input
Imports Avalon.Windows.Controls
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Persistence
Imports Zenletix.SpikemarkWeb
Imports Zenletix.SpikemarkCore.Exceptions
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports ZENLETIX.DataStructures
Imports ZENLETIX.Logging

Namespace Commands.FileCommands


    ''' <summary>
    ''' Adapts routed command events to plain ICommand objects, so menus and key gestures reach the
    ''' same command logic.
    ''' </summary>
    Public Class FileCommands
        Private ReadOnly _show As Show
        ''' <summary>
        ''' Used only to build the open command; the other commands get the show and stagehand list
        ''' alone.
        ''' </summary>
        Private ReadOnly _stagehandSelectionManager As IStagehandSelectionManager
        Private ReadOnly _stagehandSource As UniqueObservableList(Of StagehandVM)

        Public Sub New(
                      show As Show,
                      stagehandSelectionManager As IStagehandSelectionManager,
                      stagehandSource As UniqueObservableList(Of StagehandVM))
            _show = show
            _stagehandSelectionManager = stagehandSelectionManager
            _stagehandSource = stagehandSource
            ' _SpikemarkOptions is the backing field of the read-only SpikemarkOptions property,
            ' so it can only be set here.
            _SpikemarkOptions = New SpikemarkOptionsCommand(_show, _show.PlaybackManager)
            ' The command objects are created before registration because every handler registered
            ' below forwards to one of them.
            NewCmd = New NewCommand(_show, _stagehandSource)
            OpenFileCmd = New OpenCommand(_show, _stagehandSelectionManager, _stagehandSource)
            SaveCmd = New SaveCommand(_show, _stagehandSource)
            SaveAsCmd = New SaveAsCommand(_show, _stagehandSource)
            ExitCmd = New ExitCommand(_show, _stagehandSource)
            ExitWithRestartCmd = New ExitWithRestartCommand(_show, _stagehandSource)
            NewFromShowCmd = New NewFromShowCommand(_show, _stagehandSource)
            PrintCmd = New PrintShowCommand(_show, _stagehandSource)
            ImportStagehandsCmd = New ImportStagehandsCommand(_show, _stagehandSource)


            'Register all the commands on startup
            Dim gesture As KeyGesture

            gesture = New KeyGesture(Key.N, ModifierKeys.Control)
            ' Each registration passes the shared field that the matching public property returns,
            ' a command name, the menu text, an optional key gesture and this instance's execute
            ' and can-execute handlers.
            BrararenCommands.RegisterCommand(_new, "NewShow", "New", gesture, AddressOf ExecuteNewShow, AddressOf CanExecuteNewShow)

            gesture = New KeyGesture(Key.O, ModifierKeys.Control)
            BrararenCommands.RegisterCommand(_openFile, "Open", "Open...", gesture, AddressOf ExecuteOpenFile, AddressOf CanExecuteOpenFile)

            gesture = New KeyGesture(Key.S, ModifierKeys.Control)
            BrararenCommands.RegisterCommand(_save, "Save", "Save", gesture, AddressOf ExecuteSave, AddressOf CanExecuteSave)

            ' Save As gets Nothing for the gesture, so it has no keyboard shortcut.
            BrararenCommands.RegisterCommand(_saveAs, "SaveAs", "Save As...", Nothing, AddressOf ExecuteSaveAs, AddressOf CanExecuteSaveAs)

            gesture = New KeyGesture(Key.F4, ModifierKeys.Alt)
            BrararenCommands.RegisterCommand(_exit, "Quit", "Exit", gesture, AddressOf ExecuteQuit, AddressOf CanExecuteQuit)

            ' Adding Shift keeps this gesture apart from Ctrl+N, which creates a blank show.
            gesture = New KeyGesture(Key.N, ModifierKeys.Control Or ModifierKeys.Shift)
            BrararenCommands.RegisterCommand(_newFromShow, "NewFromShow", "New From Show...", gesture, AddressOf ExecuteNewFromShow, AddressOf CanExecuteNewFromShow)

            gesture = New KeyGesture(Key.P, ModifierKeys.Control)

            BrararenCommands.RegisterCommand(_print, "Print", "Print...", gesture, AddressOf ExecutePrint, AddressOf CanExecutePrint)

            ' Import Stagehands has no gesture either.
            BrararenCommands.RegisterCommand(_importStagehands, "ImportStagehands", "Import Stagehands...", Nothing, AddressOf ExecuteImportStagehands, AddressOf CanExecuteImportStagehands)


        End Sub

        Public ReadOnly Property SpikemarkOptions As ICommand

        Private Property NewCmd As ICommand
        ''' <summary>
        ''' The routed commands are Shared, so every FileCommands instance exposes the same objects,
        ''' while the handlers passed for them are methods of one instance.
        ''' </summary>
        Shared _new As RoutedUICommand
        Shared ReadOnly Property NewShow As RoutedUICommand
            Get
                Return _new
            End Get
        End Property
        ''' <summary>
        ''' The routed parameter is passed through unchanged, so a command parameter set in XAML
        ''' reaches NewCmd.
        ''' </summary>
        Sub ExecuteNewShow(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
            NewCmd.Execute(e.Parameter)
        End Sub
        Sub CanExecuteNewShow(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
            ' Setting Handled stops the CanExecute query from routing further once this class has
            ' answered it; every CanExecute handler below follows the same pattern.
            e.CanExecute = NewCmd.CanExecute(e.Parameter)
            e.Handled = True
        End Sub

        Public Property OpenFileCmd As ICommand

        Shared _openFile As RoutedUICommand
        Public ReadOnly Property OpenFile As RoutedUICommand
            Get
                Return _openFile
            End Get
        End Property

        Sub ExecuteOpenFile(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
            OpenFileCmd.Execute(e.Parameter)
        End Sub
        Sub CanExecuteOpenFile(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
            e.CanExecute = OpenFileCmd.CanExecute(e.Parameter)
            e.Handled = True
        End Sub

        Private Property SaveCmd As ICommand

        Shared _save As RoutedUICommand
        Public ReadOnly Property Save As RoutedUICommand
            Get
                Return _save
            End Get
        End Property
        Sub ExecuteSave(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
            SaveCmd.Execute(e.Parameter)
        End Sub
        Sub CanExecuteSave(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
            e.CanExecute = SaveCmd.CanExecute(e.Parameter)
            e.Handled = True
        End Sub

        Private Property SaveAsCmd As ICommand

        Shared _saveAs As RoutedUICommand
        Public ReadOnly Property SaveAs As RoutedUICommand
            Get
                Return _saveAs
            End Get
        End Property

        Sub ExecuteSaveAs(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
            SaveAsCmd.Execute(e.Parameter)
        End Sub
        Sub CanExecuteSaveAs(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
            e.CanExecute = SaveAsCmd.CanExecute(e.Parameter)
            e.Handled = True
        End Sub

        Public Property ExitCmd As ICommand

        Shared _exit As RoutedUICommand
        Public ReadOnly Property Quit As RoutedUICommand
            Get
                Return _exit
            End Get
        End Property

        Sub ExecuteQuit(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
            ExitCmd.Execute(e.Parameter)
        End Sub
        Sub CanExecuteQuit(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
            e.CanExecute = ExitCmd.CanExecute(e.Parameter)
            e.Handled = True
        End Sub

        Public Property ExitWithRestartCmd As ICommand

        Shared _exitWithRestart As RoutedUICommand
        Public ReadOnly Property ExitWithRestart As RoutedUICommand
            Get
                Return _exitWithRestart
            End Get
        End Property

        Sub ExecuteExitWithRestart(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
            ExitWithRestartCmd.Execute(e.Parameter)
        End Sub
        Sub CanExecuteExitWithRestart(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
            e.CanExecute = ExitWithRestartCmd.CanExecute(e.Parameter)
            e.Handled = True
        End Sub

        Private Property NewFromShowCmd As ICommand
        Shared _newFromShow As RoutedUICommand
        Public ReadOnly Property NewFromShow As RoutedUICommand
            Get
                Return _newFromShow
            End Get
        End Property
        Sub ExecuteNewFromShow(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
            NewFromShowCmd.Execute(e.Parameter)
        End Sub
        Sub CanExecuteNewFromShow(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
            e.CanExecute = NewFromShowCmd.CanExecute(e.Parameter)
            e.Handled = True
        End Sub


        Public Property PrintCmd As ICommand

        Shared _print As RoutedUICommand
        Public ReadOnly Property Print As RoutedUICommand
            Get
                Return _print
            End Get
        End Property

        Sub ExecutePrint(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
            PrintCmd.Execute(e.Parameter)
        End Sub

        Sub CanExecutePrint(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
            e.CanExecute = PrintCmd.CanExecute(e.Parameter)
            e.Handled = True
        End Sub

        Private Property ImportStagehandsCmd As ICommand
        Shared _importStagehands As RoutedUICommand
        Public ReadOnly Property ImportStagehands As RoutedUICommand
            Get
                Return _importStagehands
            End Get
        End Property
        Sub ExecuteImportStagehands(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
            ImportStagehandsCmd.Execute(e.Parameter)
        End Sub
        Sub CanExecuteImportStagehands(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
            e.CanExecute = ImportStagehandsCmd.CanExecute(e.Parameter)
            e.Handled = True
        End Sub
    End Class

    ''' <summary>
    ''' Adds stagehands from one or more stagehand files into the open show without changing which
    ''' file the show is saved to.
    ''' </summary>
    Public Class ImportStagehandsCommand
        Inherits BaseFileCommand

        Private _Name As String = "Import Stagehands"

        Public Sub New(show As Show, stagehandSource As UniqueObservableList(Of StagehandVM))
            MyBase.New(show, stagehandSource)
        End Sub

        Protected Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
            ' Importing is blocked while the show is in run-only mode.
            Return ((Not _show.RunOnlyMode))
        End Function

        <AuthorizationAspect(PermissionName:="Import Stagehands")>
        Protected Overrides Sub SecureExecute(parameter As Object)
            Dim dlg = New Microsoft.Win32.OpenFileDialog()
            dlg.Filter = "Stagehand Files (*.stgh)|*.stgh"
            ' Several files can be picked at once; each is loaded in turn in the loop below.
            dlg.Multiselect = True
            Dim result = dlg.ShowDialog()
            ' ShowDialog returns a nullable Boolean, and this test passes only when the user
            ' confirmed; Cancel or closing the dialog skips the import.
            If result = True Then
                ActivityLog.LogInfo(Me, "Executed")

                ' Captured before loading so the file name can be put back after the imports.
                Dim previousFilePath = _show.FileName
                Try
                    ' The whole loop sits in one Try, so a format error stops the remaining files.
                    ' For example, with three files chosen and the second unreadable, the first is
                    ' imported, the error box appears and the third is never read.
                    For Each filename In dlg.FileNames
                        ' Only FileFormatException is caught below, so this exception leaves the
                        ' method before the file name is restored.
                        If (Not IO.File.Exists(filename)) Then Throw New Exception("File not found.")

                        Dim persistence As New Disk(filename)
                        ' Swapping in the stagehand import loader makes Disk add stagehands to
                        ' this show instead of loading a full show.
                        persistence.Loader = New Persistence.V2.Version2StagehandImport(_show)
                        persistence.Load()
                    Next
                Catch ex As FileFormatException
                    MessageBox.Show("The file was unable to be opened.  The file is possibly corrupted or an unsupported file format.", "File Error", MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
                ' Puts back the file name captured before the loop, so the show stays tied to its
                ' own file after stagehands are merged in.
                _show.FileName = previousFilePath
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Starts a new, unsaved show from the contents of an existing show file, then connects all
    ''' stagehands.
    ''' </summary>
    Public Class NewFromShowCommand
        Inherits BaseFileCommand

        Public Sub New(show As Show, stagehandSource As UniqueObservableList(Of StagehandVM))
            MyBase.New(show, stagehandSource)
        End Sub

        Private _Name As String = "New From Show"
        Protected Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
            ' Disabled while a connect-all of stagehands is in progress.
            Return ((Not _show.Stagehands.IsConnectingToAll))
        End Function

        <AuthorizationAspect(PermissionName:="New From Show")>
        Protected Overrides Sub SecureExecute(parameter As Object)

            ' OrElse skips the save prompt when the show is clean; when it is dirty, the open
            ' dialog appears only if HandleDirtyShow allows it.
            If (_show.IsDirty = False OrElse HandleDirtyShow()) Then DisplayOpenDlg()

        End Sub

        ''' <summary>
        ''' Returns True when the caller may go on to replace the show: after Discard, or after a
        ''' save attempt. Returns False on Cancel, or when the show still has no file after Save (Save
        ''' As was cancelled).
        ''' </summary>
        Private Function HandleDirtyShow() As Boolean
            Dim dlg = New SaveChangesDialog()
            dlg.ShowDialog()
            Select Case dlg.SaveResult
                Case SaveChangesDialog.SaveChanges.Cancel
                    Return False
                Case SaveChangesDialog.SaveChanges.Discard
                    Return True
                Case Else
                    ' Save is tried first; if it cannot run, Save As is used so the user can pick
                    ' a file.
                    Dim saveCmd As New SaveCommand(_show, _stagehandSource)
                    If (saveCmd.CanExecute(Nothing)) Then
                        saveCmd.Execute(Nothing)
                    Else
                        Dim saveAsCmd As New SaveAsCommand(_show, _stagehandSource)
                        saveAsCmd.Execute(Nothing)
                    End If
                    ' A show that still has no file name was not saved, so the replacement is
                    ' stopped.
                    If String.IsNullOrEmpty(_show.FileName) Then Return False
                    Return True
            End Select
        End Function

        Private Sub DisplayOpenDlg()
            Dim dlg = New Microsoft.Win32.OpenFileDialog()
            ' The second filter entry lets the user pick a file with any extension.
            dlg.Filter = "Brararen Files (*.avs)|*.avs|All Files (*.*)|*.*"
            Dim result = dlg.ShowDialog()
            If result = True Then
                ActivityLog.LogInfo(Me, "Executed")

                ' Each open window is passed to CloseAnyButMainWindow before the new show is
                ' loaded.
                For Each w As Window In My.Application.Windows
                    CloseAnyButMainWindow(w)
                Next

                ' Windows are handled only after the user confirms, so cancelling the dialog
                ' leaves them open.
                OpenFileWithName(dlg.FileName)
            End If
        End Sub

        Private Sub OpenFileWithName(filename As String)
            Try
                Dim disk As New Disk(filename)
                ' These ISettings objects are passed to LoadNewFromShow together with the file.
                Dim disposables As New List(Of ISettings)
                disposables.Add(New WindowLayoutManager())
                disposables.Add(New WebServerPersistence())
                disk.LoadNewFromShow(disposables)
                ' Clearing the file name leaves the loaded show untitled. HandleDirtyShow then
                ' sees it as unsaved, and Save cannot write back over the source file until a new
                ' name is chosen.
                _show.FileName = Nothing


                ' The new show is given one Cue built from 1.0.
                _show.Cues.Add(New Cue(1.0))

                'connect all by default when creating a new show from another show
                Dim cmd = New ConnectAllStagehandsCommand()
                ' Connect-all runs only if its CanExecute allows it; otherwise the refusal is
                ' logged and the show still opens.
                If (cmd.CanExecute(Nothing)) Then
                    cmd.Execute(Nothing)
                Else
                    ActivityLog.LogInfo(Me, "Can't execute connect all")
                End If
            Catch
                MessageBox.Show("The file was unable to be opened.  The file is possibly corrupted or an unsupported file format or it may be missing.", "File Error", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK, MessageBoxOptions.None)
            End Try

        End Sub

        Public Overrides Function ToString() As String
            Return "New From Command"
        End Function
    End Class

End Namespace
