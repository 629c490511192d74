Imports System.Windows.Input
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports ZENLETIX.DataStructures

Namespace Commands
    ''' <summary>
    ''' Holds one shared instance of each command, for callers that reach them without a command
    ''' group: the Showstopper's buttons (RunCueCmd, SoftStopCmd, NextCueCmd, PrevCueCmd,
    ''' JumpToCueCmd) and the main window's file and connection items. RegisterCommand makes the
    ''' routed commands of the other command groups.
    ''' </summary>
    Public Class BrararenCommands

    	''' <summary>
    	''' The main window builds this instance from the show, its stagehand view models and their
    	''' selection, and sets it before anything reads it.
    	''' </summary>
    	Public Shared Instance As BrararenCommands
    	Public NewCmd As ICommand
    	Public OpenCmd As ICommand
        Public SaveCmd As ICommand
        Public SaveAsCmd As ICommand
        Public ImportMotorCmd As ICommand
        Public ExportMotorCmd As ICommand
        Public ConnectAllCmd As ICommand = New FileCommands.ConnectAllStagehandsCommand()
        Public DisconnectAllCmd As ICommand = New DisconnectAllCommand()
        Public NextCueCmd As ICommand
        Public PrevCueCmd As ICommand
        Public JumpToCueCmd As ICommand
        Public RunCueCmd As ICommand
        Public SoftStopCmd As ICommand

        Public Sub New(show As Show, stagehandSource As UniqueObservableList(Of StagehandVM), selectionManager As IStagehandSelectionManager)
            NewCmd = New FileCommands.NewCommand(show, stagehandSource)
            OpenCmd = New FileCommands.OpenCommand(show, selectionManager, stagehandSource)
            SaveCmd = New FileCommands.SaveCommand(show, stagehandSource)
            SaveAsCmd = New FileCommands.SaveAsCommand(show, stagehandSource)
            ImportMotorCmd = New FileCommands.ImportMotorCommand(show, stagehandSource)
            ExportMotorCmd = New StagehandCommands.ExportMotorCommand(show, selectionManager)
            NextCueCmd = New CueCommands.LoadNextCueCommand(show.PlaybackManager)
            PrevCueCmd = New CueCommands.LoadPrevCueCommand(show.PlaybackManager)
            JumpToCueCmd = New CueCommands.JumpToCueCommand(show.PlaybackManager)
            RunCueCmd = New CueCommands.RunCueCommand(show.PlaybackManager)
            SoftStopCmd = New CueCommands.SoftStopCommand(show.Stagehands, show.PlaybackManager)
        End Sub

        ''' <summary>
        ''' Makes a routed command with this name, text and optional key gesture, bound on every
        ''' Window to the two handlers. ByRef hands the new command to the caller's Shared field.
        ''' </summary>
        Public Shared Sub RegisterCommand(ByRef command As RoutedUICommand, ByVal name As String, ByVal text As String, ByVal gesture As KeyGesture, ByVal executeHandler As ExecutedRoutedEventHandler, ByVal canExecuteHandler As CanExecuteRoutedEventHandler)
            Dim gestures As New InputGestureCollection()
            If gesture IsNot Nothing Then
                gestures.Add(gesture)
            End If
            command = New RoutedUICommand(text, name, GetType(BrararenCommands), gestures)
            CommandManager.RegisterClassCommandBinding(GetType(System.Windows.Window), New CommandBinding(command, executeHandler, canExecuteHandler))
        End Sub

    End Class
End Namespace
