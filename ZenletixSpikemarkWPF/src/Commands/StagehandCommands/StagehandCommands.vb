' Bridges WPF routed commands to view-model ICommand objects for stagehand operations such as
' connecting, removing, duplicating, firmware updates, drive resets and Fx actions. The
' constructor builds one ICommand per operation around the shared selection manager, then
' registers a subset of them as routed commands with display text, optional key gestures and
' Execute/CanExecute handlers. Each routed handler forwards the event's Parameter unchanged to the
' matching ICommand, so the ICommand holds all the logic and the routed layer only adds routing
' and shortcuts. The ICommand properties are assigned before registration so the handlers have a
' target as soon as events can arrive.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.Commands.StagehandCommands
Imports Zenletix.SpikemarkWPF.ViewModels

Namespace Commands.StagehandCommands
Public Class StagehandCommands

    ''' <summary>
    ''' Shared by every ICommand built in the constructor, so all of them act on the same selection
    ''' state.
    ''' </summary>
    Private _selectionManager As IStagehandSelectionManager
    ''' <summary>
    ''' Used only by the run-next-cue Fx command; the other commands here take just the selection
    ''' manager.
    ''' </summary>
    Private _playbackManager As IPlaybackManager

    ''' <summary>
    ''' Both managers must be supplied before any command runs, because each command gets the
    ''' reference at construction and this class never replaces it.
    ''' </summary>
    Public Sub New(ByVal selectionManager As IStagehandSelectionManager, Byval playbackManager As IPlaybackManager)
        _selectionManager = selectionManager
        _playbackManager = playbackManager

        ' Every command below takes the same selection manager, so a change in selection is seen
        ' by all of them without any further wiring.
        RemoveStagehandCmd  = New RemoveStagehandCommand(_selectionManager)
        ConnectCmd = New ConnectStagehandCommand(_selectionManager)
        DisConnectCmd = New DisconnectStagehandCommand(_selectionManager)
        AddLibraryMachineCmd = New AddLibraryMachineCommand(_selectionManager)
        AddMotorToGroupCmd = New AddMotorToGroupCommand(_selectionManager)
        ToggleActiveCmd = New ToggleActiveCommand(_selectionManager)
        DuplicateStagehandCmd = New DuplicateStagehandCommand(_selectionManager)
        UpdateMotorFirmwareCmd = New UpdateMotorFirmwareCommand(_selectionManager)
        TurnOnLoadCellAlarmsCmd = New TurnOnLoadCellAlarmsCommand(_selectionManager)
        TurnOffLoadCellAlarmsCmd = New TurnOffLoadCellAlarmsCommand(_selectionManager)
        LoadCellConfigurationCmd = New LoadCellConfigurationCommand(_selectionManager)
        LoadCellResetPeakCmd = New LoadCellResetPeakCommand(_selectionManager)
        LoadCellResetMinCmd = New LoadCellResetMinCommand(_selectionManager)
        AcceptStagehandLoadCellConfigCmd = New AcceptStagehandLoadCellConfig(_selectionManager)
        DriveResetCmd = New DriveResetCommand(_selectionManager)
        DriveAutoTuneCmd = New DriveAutoTuneCommand(_selectionManager)
        DriveFaultHistoryCmd= New DriveFaultHistoryCommand(_selectionManager)
        RedetectDriveCmd= New RedetectDriveCommand(_selectionManager)
        PositionScaleCmd = New PositionScaleCommand(_selectionManager)
        ResetPositionCmd = New ResetPositionCommand(_selectionManager)
        EnableFxOutputCmd = New EnableFxOutputCommand(_selectionManager)
        DisableFxOutputCmd = New DisableFxOutputCommand(_selectionManager)
        FxAddDeactivateInputActionCmd = New FxAddDeactivateInputActionCommand(_selectionManager)
        FxAddSoftStopActionCmd = New FxAddSoftStopActionCommand(_selectionManager)
        FxAddRunCueActionCmd = New FxAddRunCueActionCommand(_selectionManager)
        ' Unlike the other commands, this one also gets the playback manager, presumably so it can
        ' work out the next cue relative to playback.
        FxAddRunNextCueActionCmd = New FxAddRunNextCueActionCommand(_selectionManager, _playbackManager)
        FxAddActivateOutputActionCmd = New FxAddActivateOutputActionCommand(_selectionManager)
        FxAddDeactivateOutputActionCmd = New FxAddDeactivateOutputActionCommand(_selectionManager)
        FxAddDisableOutActionCmd = New FxAddDisableOutActionCommand(_selectionManager)
        RemoveFxActionCmd = New RemoveFxActionCommand(_selectionManager)
        GroupConnectChildrenCmd = New GroupConnectChildrenCommand(_selectionManager)
        GroupDisconnectChildrenCmd = New GroupDisconnectChildrenCommand(_selectionManager)
        ExportStagehandsCmd = New ExportStagehandCommand(_selectionManager)
        ResetPeakPositionErrorCmd = New ResetPeakPositionErrorCommand(_selectionManager)
        AbsEncoderInfoCmd = New AbsoluteEncoderInfoDialogCommand(_selectionManager)

        ' Registration happens after all ICommand properties are set; the handlers passed here
        ' dereference those properties, and a Nothing property would throw on the first routed
        ' event. Alt+R is the shortcut for the drive reset, and its handlers forward to
        ' DriveResetCmd.
        BrararenCommands.RegisterCommand(_resetDrive, "ResetDrive", "Reset Drive", New KeyGesture(Key.R, ModifierKeys.Alt), New ExecutedRoutedEventHandler(AddressOf ExecuteResetDrive), New CanExecuteRoutedEventHandler(AddressOf CanExecuteResetDrive))
        ' Nothing for the gesture means no keyboard shortcut, so deletion is reachable only
        ' through UI elements bound to the routed command.
        BrararenCommands.RegisterCommand(_removeStagehand, "RemoveStagehand", "Delete Stagehand", Nothing, New ExecutedRoutedEventHandler(AddressOf ExecuteRemoveStagehand), New CanExecuteRoutedEventHandler(AddressOf CanExecuteRemoveStagehand))
        ' Connect and Disconnect share the T key and differ only in modifier, Ctrl+T to connect
        ' and Alt+T to disconnect.
        BrararenCommands.RegisterCommand(_connect, "Connect", "Connect To Stagehand", New KeyGesture(Key.T, ModifierKeys.Control), New ExecutedRoutedEventHandler(AddressOf ExecuteConnect), New CanExecuteRoutedEventHandler(AddressOf CanExecuteConnect))
        BrararenCommands.RegisterCommand(_disconnect, "Disconnect", "Disconnect From Stagehand", New KeyGesture(Key.T, ModifierKeys.Alt), New ExecutedRoutedEventHandler(AddressOf ExecuteDisconnect), New CanExecuteRoutedEventHandler(AddressOf CanExecuteDisconnect))
        BrararenCommands.RegisterCommand(_addLibraryMachine, "AddLibraryMachine", "Add Library Machine", Nothing , New ExecutedRoutedEventHandler(AddressOf ExecuteAddLibraryMachine), New CanExecuteRoutedEventHandler(AddressOf CanExecuteAddLibraryMachine))
        BrararenCommands.RegisterCommand(_addMotorToGroup, "AddMotorToGroup", "Add Motor To Group", Nothing , New ExecutedRoutedEventHandler(AddressOf ExecuteAddMotorToGroup), New CanExecuteRoutedEventHandler(AddressOf CanExecuteAddMotorToGroup))
        BrararenCommands.RegisterCommand(_toggleActive, "ToggleActive", "Toggle Active", Nothing , New ExecutedRoutedEventHandler(AddressOf ExecuteToggleActive), New CanExecuteRoutedEventHandler(AddressOf CanExecuteToggleActive))
        ' Key.D1 is the top-row digit 1, so Alt+1 triggers duplication; the numeric keypad 1 is a
        ' different Key value and does not match.
        BrararenCommands.RegisterCommand(_duplicateStagehand, "DuplicateStagehand", "Duplicate Stagehand", New KeyGesture(Key.D1, ModifierKeys.Alt), New ExecutedRoutedEventHandler(AddressOf ExecuteDuplicateStagehand), New CanExecuteRoutedEventHandler(AddressOf CanExecuteDuplicateStagehand))
        BrararenCommands.RegisterCommand(_updateMotorFirmware, "UpdateMotorFirmware", "Update Motor Firmware", Nothing , New ExecutedRoutedEventHandler(AddressOf ExecuteUpdateMotorFirmware), New CanExecuteRoutedEventHandler(AddressOf CanExecuteUpdateMotorFirmware))
        BrararenCommands.RegisterCommand(_removeFxAction, "RemoveFxAction", "Delete Action", Nothing , New ExecutedRoutedEventHandler(AddressOf ExecuteRemoveFxAction), New CanExecuteRoutedEventHandler(AddressOf CanExecuteRemoveFxAction))
        ' The handler names here are singular (ExecuteExportStagehand) while the field and
        ' property are plural; they still refer to the same export command.
        BrararenCommands.RegisterCommand(_exportStagehands, "ExportStagehands", "Export Stagehands...", Nothing, New ExecutedRoutedEventHandler(AddressOf ExecuteExportStagehand), New CanExecuteRoutedEventHandler(AddressOf CanExecuteExportStagehand))
    End Sub

    ''' <summary>
    ''' These ICommand properties are what the routed handlers call into. They have public setters,
    ''' so replacing one after construction also changes what the corresponding routed command does.
    ''' </summary>
    Public Property RemoveStagehandCmd As ICommand
    Public Property ConnectCmd As ICommand
    Public Property DisConnectCmd As ICommand
    Public Property AddLibraryMachineCmd As ICommand
    Public Property UpdateMotorFirmwareCmd As ICommand
    Public Property AddMotorToGroupCmd As ICommand
    Public Property ToggleActiveCmd As ICommand
    Public Property DuplicateStagehandCmd As ICommand
    Public Property TurnOnLoadCellAlarmsCmd As ICommand
    Public Property TurnOffLoadCellAlarmsCmd As ICommand
    Public Property LoadCellConfigurationCmd As ICommand
    Public Property LoadCellResetPeakCmd As ICommand
    Public Property LoadCellResetMinCmd As ICommand
    Public Property AcceptStagehandLoadCellConfigCmd As ICommand
    Public Property DriveResetCmd As ICommand
    Public Property DriveAutoTuneCmd As ICommand
    Public Property DriveFaultHistoryCmd As ICommand
    Public Property RedetectDriveCmd As ICommand
    Public Property PositionScaleCmd As ICommand
    Public Property ResetPositionCmd As ICommand
    Public Property EnableFxOutputCmd As ICommand
    Public Property DisableFxOutputCmd As ICommand
    Public Property FxAddDeactivateInputActionCmd As ICommand
    Public Property FxAddSoftStopActionCmd As ICommand
    Public Property FxAddRunCueActionCmd As ICommand
    Public Property FxAddRunNextCueActionCmd As ICommand
    Public Property FxAddActivateOutputActionCmd As ICommand
    Public Property FxAddDeactivateOutputActionCmd As ICommand
    Public Property FxAddDisableOutActionCmd As ICommand
    Public Property RemoveFxActionCmd As ICommand
    Public Property GroupConnectChildrenCmd As ICommand
    Public Property GroupDisconnectChildrenCmd As ICommand
    Public Property ExportStagehandsCmd As ICommand
    Public Property ResetPeakPositionErrorCmd As ICommand
    Public Property AbsEncoderInfoCmd As ICommand

    ''' <summary>
    ''' These shared fields are handed to RegisterCommand in the constructor and read by the
    ''' read-only properties below; nothing else in this class assigns them.
    ''' </summary>
    Private Shared _removeStagehand As RoutedUICommand
    Private Shared _connect As RoutedUICommand
    Private Shared _disconnect As RoutedUICommand
    Private Shared _addLibraryMachine As RoutedUICommand
    Private Shared _addMotorToGroup As RoutedUICommand
    Private Shared _moveMotorToPosition As RoutedUICommand
    Private Shared _toggleActive As RoutedUICommand
    Private Shared _duplicateStagehand As RoutedUICommand
    Private Shared _updateMotorFirmware As RoutedUICommand
    Private Shared _removeFxAction As RoutedUICommand
    Private Shared _selectStagehandsInCue As RoutedUICommand
    Private Shared _exportStagehands As RoutedUICommand
    Private Shared _resetDrive As RoutedUICommand


    ''' <summary>
    ''' Exposes the shared routed command so that XAML or callers can bind to it; the value is
    ''' whatever the shared field holds at the time of the read.
    ''' </summary>
    Public ReadOnly Property RemoveFxAction As RoutedUICommand
        Get
            Return _removeFxAction
        End Get
    End Property

    ''' <summary>
    ''' Sets CanExecute from the ICommand for the same parameter, so a menu item or button bound to
    ''' the routed command is enabled exactly when the ICommand would accept it.
    ''' </summary>
    Private Sub CanExecuteRemoveFxAction(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = RemoveFxActionCmd.CanExecute(e.Parameter)
        ' Marking the event handled stops WPF from routing the CanExecute query further up the
        ' element tree, so no outer binding can override this answer.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Passes the parameter through unchanged; any validation or null handling is left to
    ''' RemoveFxActionCmd.
    ''' </summary>
    Private Sub ExecuteRemoveFxAction(sender As Object, e As ExecutedRoutedEventArgs)
        RemoveFxActionCmd.Execute(e.Parameter)
    End Sub

    Public ReadOnly Property AddLibraryMachine As RoutedUICommand
        Get
            Return _addLibraryMachine
        End Get
    End Property

    ''' <summary>
    ''' Runs the add-library-machine ICommand. Unlike the remove-Fx-action handlers, this pair and
    ''' those after it are Public, so other code can call them directly.
    ''' </summary>
    Public Sub ExecuteAddLibraryMachine(sender As Object, e As ExecutedRoutedEventArgs)
        AddLibraryMachineCmd.Execute(e.Parameter)
    End Sub

    ''' <summary>
    ''' The same enable logic as the other CanExecute handlers: it mirrors the ICommand's CanExecute
    ''' and stops further routing.
    ''' </summary>
    Public Sub CanExecuteAddLibraryMachine(ByVal sender As Object,ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = AddLibraryMachineCmd.CanExecute(e.Parameter)
        e.Handled = True
    End Sub

    Public ReadOnly Property UpdateMotorFirmware As RoutedUICommand
        Get
            Return _updateMotorFirmware
        End Get
    End Property

    ''' <summary>
    ''' Firmware updates go through UpdateMotorFirmwareCmd, which receives the routed parameter as
    ''' is.
    ''' </summary>
    Public Sub ExecuteUpdateMotorFirmware(sender As Object, e As ExecutedRoutedEventArgs)
        UpdateMotorFirmwareCmd.Execute(e.Parameter)
    End Sub

    ''' <summary>
    ''' If the ICommand returns False for the parameter, for example when nothing applicable is
    ''' selected, WPF disables the bound controls.
    ''' </summary>
    Public Sub CanExecuteUpdateMotorFirmware(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = UpdateMotorFirmwareCmd.CanExecute(e.Parameter)
        e.Handled = True
    End Sub

    Public ReadOnly Property RemoveStagehand As RoutedUICommand
        Get
            Return _removeStagehand
        End Get
    End Property

    ''' <summary>
    ''' Deletion uses the routed parameter as given; with no parameter it is Nothing and
    ''' RemoveStagehandCmd decides what that means.
    ''' </summary>
    Public Sub ExecuteRemoveStagehand(sender As Object, e As ExecutedRoutedEventArgs)
        RemoveStagehandCmd.Execute(e.Parameter)
    End Sub

    ''' <summary>
    ''' Checked again whenever WPF requeries commands, so the enabled state follows selection
    ''' changes made through the selection manager.
    ''' </summary>
    Public Sub CanExecuteRemoveStagehand(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = RemoveStagehandCmd.CanExecute(e.Parameter)
        e.Handled = True
    End Sub

    Public ReadOnly Property Connect As RoutedUICommand
        Get
            Return _connect
        End Get
    End Property

    ''' <summary>
    ''' Reached both from bound controls and from Ctrl+T, with the same forwarding in each case.
    ''' </summary>
    Public Sub ExecuteConnect(sender As Object, e As ExecutedRoutedEventArgs)
        ConnectCmd.Execute(e.Parameter)
    End Sub

    ''' <summary>
    ''' Determines whether the Ctrl+T shortcut does anything; when this reports False, the key
    ''' gesture is ignored.
    ''' </summary>
    Public Sub CanExecuteConnect(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = ConnectCmd.CanExecute(e.Parameter)
        e.Handled = True
    End Sub

    Public ReadOnly Property Disconnect As RoutedUICommand
        Get
            Return _disconnect
        End Get
    End Property

    ''' <summary>
    ''' Forwards to the DisConnectCmd property, whose capitalisation differs from the routed command
    ''' name but which is the same command.
    ''' </summary>
    Public Sub ExecuteDisconnect(sender As Object, e As ExecutedRoutedEventArgs)
        DisConnectCmd.Execute(e.Parameter)
    End Sub

    ''' <summary>
    ''' Gates Alt+T and any disconnect controls on DisConnectCmd's own CanExecute check.
    ''' </summary>
    Public Sub CanExecuteDisconnect(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = DisConnectCmd.CanExecute(e.Parameter)
        e.Handled = True
    End Sub

    Public ReadOnly Property AddMotorToGroup As RoutedUICommand
        Get
            Return _addMotorToGroup
        End Get
    End Property

    ''' <summary>
    ''' Runs the add-motor-to-group ICommand with the routed parameter.
    ''' </summary>
    Public Sub ExecuteAddMotorToGroup(sender As Object, e As ExecutedRoutedEventArgs)
        AddMotorToGroupCmd.Execute(e.Parameter)
    End Sub

    ''' <summary>
    ''' Enables the add-to-group routed command only when the ICommand accepts the current
    ''' parameter.
    ''' </summary>
    Public Sub CanExecuteAddMotorToGroup(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = AddMotorToGroupCmd.CanExecute(e.Parameter)
        e.Handled = True
    End Sub

    Public ReadOnly Property ToggleActive As RoutedUICommand
        Get
            Return _toggleActive
        End Get
    End Property

    ''' <summary>
    ''' One routed command covers both directions of the toggle; which state results is decided by
    ''' ToggleActiveCmd.
    ''' </summary>
    Public Sub ExecuteToggleActive(sender As Object, e As ExecutedRoutedEventArgs)
        ToggleActiveCmd.Execute(e.Parameter)
    End Sub

    ''' <summary>
    ''' Stops routing after answering, so the toggle's enabled state comes only from
    ''' ToggleActiveCmd.
    ''' </summary>
    Public Sub CanExecuteToggleActive(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = ToggleActiveCmd.CanExecute(e.Parameter)
        e.Handled = True
    End Sub

    Public ReadOnly Property DuplicateStagehand As RoutedUICommand
        Get
            Return _duplicateStagehand
        End Get
    End Property

    ''' <summary>
    ''' Triggered by Alt+1 or bound controls; duplication is carried out by DuplicateStagehandCmd.
    ''' </summary>
    Public Sub ExecuteDuplicateStagehand(sender As Object, e As ExecutedRoutedEventArgs)
        DuplicateStagehandCmd.Execute(e.Parameter)
    End Sub

    ''' <summary>
    ''' When this is False, Alt+1 is ignored and duplicate controls are disabled.
    ''' </summary>
    Public Sub CanExecuteDuplicateStagehand(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = DuplicateStagehandCmd.CanExecute(e.Parameter)
        e.Handled = True
    End Sub

    Public ReadOnly Property ExportStagehands As RoutedUICommand
        Get
            Return _exportStagehands
        End Get
    End Property

    ''' <summary>
    ''' Starts the export through ExportStagehandsCmd, which receives the routed parameter.
    ''' </summary>
    Public Sub ExecuteExportStagehand(sender As Object, e As ExecutedRoutedEventArgs)
       ExportStagehandsCmd.Execute(e.Parameter)
    End Sub

    ''' <summary>
    ''' Export is enabled exactly when ExportStagehandsCmd.CanExecute agrees for this parameter.
    ''' </summary>
    Public Sub CanExecuteExportStagehand(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = ExportStagehandsCmd.CanExecute(e.Parameter)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' The routed drive-reset command exposed here maps to DriveResetCmd, not to an ICommand
    ''' property named ResetDrive.
    ''' </summary>
    Public ReadOnly Property ResetDrive As RoutedUICommand
        Get
            Return _resetDrive
        End Get
    End Property

    ''' <summary>
    ''' Reached from Alt+R as well as bound controls, and forwards to DriveResetCmd.
    ''' </summary>
    Public Sub ExecuteResetDrive(sender As Object, e As ExecutedRoutedEventArgs)
        DriveResetCmd.Execute(e.Parameter)
    End Sub

    ''' <summary>
    ''' Decides whether Alt+R is live; the answer comes entirely from DriveResetCmd, and marking it
    ''' handled stops the query from reaching outer bindings.
    ''' </summary>
    Public Sub CanExecuteResetDrive(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = DriveResetCmd.CanExecute(e.Parameter)
        e.Handled = True
    End Sub

End Class
End Namespace
