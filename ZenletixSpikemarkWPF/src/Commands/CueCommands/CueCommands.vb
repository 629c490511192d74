' Exposes cue and playback operations in two forms: plain ICommand objects built from the cue,
' stagehand, playback and cue view-model sources passed in, and routed UI commands that carry
' keyboard shortcuts. The constructor stores the sources, builds the ICommand objects, and then
' registers each routed command through RegisterCommand. RegisterCommand adds a class-wide command
' binding for the Window type. Each binding's handlers forward the routed event's parameter to the
' matching ICommand. A shortcut or menu item in a window therefore reaches the same object that a
' direct binding to the ICommand property would use.
Imports System.Windows.Input
Imports Zenletix.SpikemarkWPF.Commands.SequenceStepCommands
Imports Zenletix.SpikemarkCore.ViewModels
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports ZENLETIX.DataStructures
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkCore.ViewModels.Collections
Imports Zenletix.SpikemarkWPF.Commands.StagehandCommands
Namespace Commands.CueCommands
    Public Class CueCommands

        Private ReadOnly _cueSelectionManager As ICueSelectionManager
        ''' <summary>
        ''' Playback manager shared by the jump, unload, next, previous, run, soft stop and delete
        ''' playback commands, so they all act on one playback state.
        ''' </summary>
        Private ReadOnly _playbackManager As IPlaybackManager
        ''' <summary>
        ''' The add and duplicate commands both receive this cue collection and the view-model list
        ''' below, so they work on the same collections the caller owns.
        ''' </summary>
        Private ReadOnly _cueSource As CueCollection
        ''' <summary>
        ''' Stagehand list handed to the soft stop and CAT1 stop commands.
        ''' </summary>
        Private ReadOnly _stagehandSource As IList(Of Stagehand)
        Private ReadOnly _cueVMSource As UniqueObservableList(Of CueVM)
        ''' <summary>
        ''' Returns the application's dispatcher when a WPF application object exists. Otherwise it
        ''' returns the calling thread's dispatcher, which WPF creates for that thread on first
        ''' request.
        ''' </summary>
        Public Shared Function GetADispatcher() As System.Windows.Threading.Dispatcher
            If My.Application IsNot Nothing Then
                Return My.Application.Dispatcher
            Else
                Return System.Windows.Threading.Dispatcher.CurrentDispatcher
            End If
        End Function

        ''' <summary>
        ''' The ICommand objects are assigned before any routed command is registered. The
        ''' registered handlers read those properties when they are invoked.
        ''' </summary>
        Public Sub New(ByVal cueSelectionManager As ICueSelectionManager, _
                       ByVal cueSource As CueCollection, ByVal stagehandSource As IList(Of Stagehand), _
                       ByVal playbackManager As IPlaybackManager, _
                       ByVal cueVMSource As UniqueObservableList(Of CueVM))
            _cueSelectionManager = cueSelectionManager
            _playbackManager = playbackManager
            _cueSource = cueSource
            _stagehandSource = stagehandSource
            _cueVMSource = cueVMSource

            AddCueCmd = New AddCueCommand(_cueSource, _cueVMSource)
            DuplicateCueCmd = New DuplicateCueCommand(_cueSource, _cueVMSource)
            JumpToCueCmd = New JumpToCueCommand(_playbackManager)
            UnloadCurrentCueCmd = New UnloadCurrentCueCommand(_playbackManager)
            NextCueCmd = New LoadNextCueCommand(_playbackManager)
            PrevCueCmd = New LoadPrevCueCommand(_playbackManager)
            RunCueCmd = New RunCueCommand(_playbackManager)
            SoftStopCmd = New SoftStopCommand(_stagehandSource, _playbackManager)
            AddPlaybackCmd = New AddPlaybackCommand()
            DeletePlaybackCmd = New RemovePlaybackFromShowCommand(_playbackManager, _cueSource)
            CAT1StopCmd = New CAT1StopCommand(_stagehandSource)
            EditCueCmd = New EditMovementOrTriggerCommand(False)


            ' Each routed command gets its own KeyGesture instance because RegisterCommand places
            ' it in that command's own gesture collection. Ctrl+U triggers Add Cue.
            Dim gesture As KeyGesture = New KeyGesture(Key.U, ModifierKeys.Control)
            RegisterCommand(_addCue, "AddCue", "Add Cue...", gesture, AddressOf ExecuteAddCue, AddressOf CanExecuteAddCue)

            ' Passing Nothing leaves the gesture collection empty, so Duplicate Cue has no
            ' keyboard shortcut.
            RegisterCommand(_duplicateCue, "DuplicateCue", "Duplicate Cue...", Nothing, AddressOf ExecuteDuplicateCue, AddressOf CanExecuteDuplicateCue)

            ' Playback keys are F4 for jump, Ctrl+F4 for unload, F3 for next, F2 for previous, F6
            ' for soft stop and F5 for run.
            gesture = New KeyGesture(Key.F4)
            RegisterCommand(_jumpToCue, "JumpToCue", "Jump To Cue...", gesture, AddressOf ExecuteJumpToCue, AddressOf CanExecuteJumpToCue)

            gesture = New KeyGesture(Key.F4, ModifierKeys.Control)
            RegisterCommand(_unloadCurrentCue, "UnloadCurrentCue", "Unload Current Cue", gesture, AddressOf ExecuteUnloadCurrentCue, AddressOf CanExecuteUnloadCurrentCue)

            gesture = New KeyGesture(Key.F3)
            RegisterCommand(_nextCue, "NextCue", "Next Cue", gesture, AddressOf ExecuteNextCue, AddressOf CanExecuteNextCue)

            gesture = New KeyGesture(Key.F2)
            RegisterCommand(_prevCue, "PreviousCue", "Previous Cue", gesture, AddressOf ExecutePreviousCue, AddressOf CanExecutePreviousCue)

            gesture = New KeyGesture(Key.F6)
            RegisterCommand(_softStop, "SoftStop", "Soft Stop", gesture, AddressOf ExecuteSoftStop, AddressOf CanExecuteSoftStop)

            gesture = New KeyGesture(Key.F5)
            RegisterCommand(_runCue, "RunCue", "Run Cue", gesture, AddressOf ExecuteRunCue, AddressOf CanExecuteRunCue)

            RegisterCommand(_addPlayback, "AddPlayback", "Add Playback", Nothing, AddressOf ExecuteAddPlayback, AddressOf CanExecuteAddPlayback)

            RegisterCommand(_editCue, "EditCue", "Edit Cue", Nothing, AddressOf ExecuteEditCue, AddressOf CanExecuteEditCue)

        End Sub


        Public Property AddCueCmd As ICommand
        Public Property DuplicateCueCmd As ICommand
        Public Property JumpToCueCmd As ICommand
        Public Property UnloadCurrentCueCmd As ICommand
        Public Property NextCueCmd As ICommand
        Public Property PrevCueCmd As ICommand
        Public Property SoftStopCmd As ICommand
        Public Property RunCueCmd As ICommand
        Public Property AddPresetCmd As ICommand
        Public Property EditPresetCmd As ICommand
        Public Property DeletePresetCmd As ICommand
        Public Property AddPlaybackCmd As ICommand
        Public Property DeletePlaybackCmd As ICommand
        Public Property CAT1StopCmd As ICommand
        Public Property EditCueCmd As ICommand


        ''' <summary>
        ''' Builds the routed command from the text, name and optional gesture, with this type as
        ''' its owner. It writes the command into the shared field passed ByRef so the matching
        ''' property returns it. RegisterClassCommandBinding attaches the binding to the Window
        ''' class, so every window, including ones opened later, handles the command as it routes
        ''' through. The delegates in the binding point at this instance's handlers.
        ''' </summary>
        Private Shared Sub RegisterCommand(ByRef command As RoutedUICommand, ByVal name As String, ByVal text As String, ByVal gesture As KeyGesture, ByVal executeHandler As ExecutedRoutedEventHandler, ByVal canExecuteHandler As CanExecuteRoutedEventHandler)
            Dim gestures As InputGestureCollection = New InputGestureCollection()
            If gesture IsNot Nothing Then
                gestures.Add(gesture)
            End If
            command = New RoutedUICommand(text, name, GetType(CueCommands), gestures)
            Dim binding As CommandBinding = New CommandBinding(command, executeHandler, canExecuteHandler)
            CommandManager.RegisterClassCommandBinding(GetType(System.Windows.Window), binding)
        End Sub


        ''' <summary>
        ''' Shared backing field, filled by RegisterCommand through ByRef. The instance property
        ''' only reads it.
        ''' </summary>
        Private Shared _addCue As RoutedUICommand
        Public ReadOnly Property AddCue() As RoutedUICommand
            Get
                Return _addCue
            End Get
        End Property
        ''' <summary>
        ''' Each Execute handler passes the routed event's parameter to the matching ICommand, so
        ''' the routed path and the direct path share one implementation.
        ''' </summary>
        Public Sub ExecuteAddCue(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
            AddCueCmd.Execute(e.Parameter)
        End Sub
        ''' <summary>
        ''' Setting Handled stops the CanExecute query from routing further once this binding has
        ''' answered.
        ''' </summary>
        Public Sub CanExecuteAddCue(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
            e.CanExecute = AddCueCmd.CanExecute(e.Parameter)
            e.Handled = True
        End Sub

        Private Shared _duplicateCue As RoutedUICommand
        Public ReadOnly Property DuplicateCue() As RoutedUICommand
            Get
                Return _duplicateCue
            End Get
        End Property
        Public Sub ExecuteDuplicateCue(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
            DuplicateCueCmd.Execute(e.Parameter)
        End Sub
        Public Sub CanExecuteDuplicateCue(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
            e.CanExecute = DuplicateCueCmd.CanExecute(e.Parameter)
            e.Handled = True
        End Sub


        ''' <summary>
        ''' Edit Cue has no shortcut. It forwards to the edit command, which was constructed with
        ''' False.
        ''' </summary>
        Private Shared _editCue As RoutedUICommand
        Public ReadOnly Property EditCue() As RoutedUICommand
            Get
                Return _editCue
            End Get
        End Property
        Public Sub ExecuteEditCue(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
            EditCueCmd.Execute(e.Parameter)
        End Sub
        Public Sub CanExecuteEditCue(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
            e.CanExecute = EditCueCmd.CanExecute(e.Parameter)
            e.Handled = True
        End Sub

        ''' <summary>
        ''' Jump To Cue is bound to F4, and its parameter goes unchanged to the playback-manager
        ''' command.
        ''' </summary>
        Private Shared _jumpToCue As RoutedUICommand
        Public ReadOnly Property JumpToCue() As RoutedUICommand
            Get
                Return _jumpToCue
            End Get
        End Property
        Public Sub ExecuteJumpToCue(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
            JumpToCueCmd.Execute(e.Parameter)
        End Sub
        Public Sub CanExecuteJumpToCue(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
            e.CanExecute = JumpToCueCmd.CanExecute(e.Parameter)
            e.Handled = True
        End Sub

        ''' <summary>
        ''' Unload Current Cue also uses F4 but requires Ctrl, so its gesture is distinct from Jump
        ''' To Cue.
        ''' </summary>
        Private Shared _unloadCurrentCue As RoutedUICommand
        Public ReadOnly Property UnloadCurrentCue() As RoutedUICommand
            Get
                Return _unloadCurrentCue
            End Get
        End Property
        Public Sub ExecuteUnloadCurrentCue(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
            UnloadCurrentCueCmd.Execute(e.Parameter)
        End Sub
        Public Sub CanExecuteUnloadCurrentCue(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
            e.CanExecute = UnloadCurrentCueCmd.CanExecute(e.Parameter)
            e.Handled = True
        End Sub

        ''' <summary>
        ''' Next Cue is bound to F3. Whether it is enabled is decided entirely by
        ''' NextCueCmd.CanExecute.
        ''' </summary>
        Private Shared _nextCue As RoutedUICommand
        Public ReadOnly Property NextCue() As RoutedUICommand
            Get
                Return _nextCue
            End Get
        End Property
        Public Sub ExecuteNextCue(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
            NextCueCmd.Execute(e.Parameter)
        End Sub
        Public Sub CanExecuteNextCue(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
            e.CanExecute = NextCueCmd.CanExecute(e.Parameter)
            e.Handled = True
        End Sub

        ''' <summary>
        ''' The routed command and property are named PreviousCue, while the backing field is
        ''' _prevCue and the ICommand is PrevCueCmd. All of them refer to the same action.
        ''' </summary>
        Private Shared _prevCue As RoutedUICommand
        Public ReadOnly Property PreviousCue() As RoutedUICommand
            Get
                Return _prevCue
            End Get
        End Property
        Public Sub ExecutePreviousCue(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
            PrevCueCmd.Execute(e.Parameter)
        End Sub
        Public Sub CanExecutePreviousCue(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
            e.CanExecute = PrevCueCmd.CanExecute(e.Parameter)
            e.Handled = True
        End Sub

        ''' <summary>
        ''' Soft Stop is bound to F6. It forwards to the command built with both the stagehand list
        ''' and the playback manager.
        ''' </summary>
        Private Shared _softStop As RoutedUICommand
        Public ReadOnly Property SoftStop() As RoutedUICommand
            Get
                Return _softStop
            End Get
        End Property
        Public Sub ExecuteSoftStop(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
            SoftStopCmd.Execute(e.Parameter)
        End Sub
        Public Sub CanExecuteSoftStop(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
            e.CanExecute = SoftStopCmd.CanExecute(e.Parameter)
        End Sub

        ''' <summary>
        ''' Run Cue is bound to F5. Its enabled state comes only from RunCueCmd.CanExecute for the
        ''' given parameter.
        ''' </summary>
        Private Shared _runCue As RoutedUICommand
        Public ReadOnly Property RunCue() As RoutedUICommand
            Get
                Return _runCue
            End Get
        End Property
        Public Sub ExecuteRunCue(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
            RunCueCmd.Execute(e.Parameter)
        End Sub
        Public Sub CanExecuteRunCue(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
            e.CanExecute = RunCueCmd.CanExecute(e.Parameter)
            e.Handled = True
        End Sub

        ''' <summary>
        ''' Add Playback has no shortcut, and its command is built without any of this class's
        ''' sources.
        ''' </summary>
        Private Shared _addPlayback As RoutedUICommand
        Public ReadOnly Property AddPlayback() As RoutedUICommand
            Get
                Return _addPlayback
            End Get
        End Property
        Public Sub ExecuteAddPlayback(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
            AddPlaybackCmd.Execute(e.Parameter)
        End Sub
        Public Sub CanExecuteAddPlayback(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
            e.CanExecute = AddPlaybackCmd.CanExecute(e.Parameter)
            e.Handled = True
        End Sub


    End Class
End Namespace
