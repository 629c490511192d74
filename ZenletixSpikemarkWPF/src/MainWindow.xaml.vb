' Builds, in a fixed order, the stagehand and cue view models, the command groups and the
' workspace view models from the single Show instance. It then wires them into the controls
' declared in XAML and exposes them as read-only properties that the menus bind to. Many of these
' pieces share one StagehandSelectionManager, so a selection made in one panel is what the
' commands, the jog workspace and the stage visuals act on. Menu handlers either open a window
' owned by this one, or open a modal dialog and write its result back only when the dialog closes
' with OK. PropertyChanged subscriptions reattach the tag manager and the console's E-stop node
' when they are replaced.
Imports System.Windows
Imports System.Windows.Input
Imports Zenletix.SpikemarkWPF.Controls.Inspector
Imports Zenletix.SpikemarkWPF.LocationControl
Imports Zenletix.SpikemarkWPF.Utils
Imports Zenletix.SpikemarkWPF.ViewModels
Imports SpikemarkCore

Imports ZENLETIX.Logging
Imports ZENLETIX.DataStructures

''' <summary>
''' The program's main window. It builds the show's view models and command groups, hosts the
''' cue/jog content and the stagehand inspector, and its menus reach the command groups and the
''' windows that nothing else opens. WindowLayoutManager saves and restores its layout.
''' </summary>
Partial Public Class MainWindow

    ''' <summary>
    ''' The unfiltered stagehand view model list. It feeds the tag manager, stage visuals, cue view
    ''' models, and the file and Brararen commands, while filter-driven pieces get
    ''' FilterableStagehands.Filtered instead.
    ''' </summary>
    Private ReadOnly _allStagehands As UniqueObservableList(Of ViewModels.Stagehands.StagehandVM)
    ''' <summary>
    ''' Cue view models built from MyShow.Cues. Only the Filtered view reaches CueCommands, while
    ''' CuesVM receives the whole object.
    ''' </summary>
    Private ReadOnly _cues As Models.FilterableCues
    ''' <summary>
    ''' Kept as a field so the stagehand display order dialog can reach the grid's LogicController
    ''' after construction.
    ''' </summary>
    Private ReadOnly _cueGrid As Controls.CueGrid.CueGridControl

    ''' <summary>
    ''' The parts are built before InitializeComponent, because the menus bind to them.
    ''' </summary>
    Public Sub New()
        ' Every later step reads its collections, managers and providers from this object, so it
        ' must be assigned before anything else in the constructor.
        MyShow = SpikemarkCore.Show.Instance
        ' The same Show object, typed as its authorization interface, is handed to the spike,
        ' group-children, jog, cues, filter and motor editor pieces.
        Dim authProvider As SpikemarkCore.IAuthorizationProvider = MyShow

        ' Stagehand view models. Their tags come from the tag manager, which loading a show
        ' replaces, so the tag delegate reads it on every call.
        FilterableStagehands = New Models.FilterableStagehands(MyShow.Stagehands)
        ' Captured once, so every consumer below holds the same unfiltered list instance.
        _allStagehands = FilterableStagehands.Unfiltered
        ' Created over the unfiltered list and stored on the ModelManager singleton, where the tag
        ' lambda, JogVM and the stagehand filter read it.
        ModelManager.Instance.StagehandTagManager = New Models.StagehandTagManager(_allStagehands)
        ' The second delegate lets the factory map a stagehand back to its view model through
        ' FilterableStagehands.
        FilterableStagehands.ViewModelBuilder = New Models.StagehandViewModelFactory(
            Function(stagehandVm, includeAllTag) ModelManager.Instance.StagehandTagManager.GetStagehandTags(stagehandVm, includeAllTag),
            AddressOf FilterableStagehands.GetStagehandVmFromStagehand)
        ' Built over FilterableStagehands.Filtered. This one instance goes to the stage visuals,
        ' most command groups, both workspace view models, the motor editor, the cue grid, the
        ' filter and the load cell view, which is how one selection reaches every panel.
        StagehandSelectionManager = New ViewModels.StagehandSelectionManager(FilterableStagehands.Filtered)
        ' Stage visuals see every stagehand, not just the filtered ones, plus the shared
        ' selection. MainStageControl later fills CueJog.modelControl, and CreateStageControl
        ' feeds the viewer pop-outs.
        StageVisualVM = New ViewModels.StageVisuals.StageVisualManager(_allStagehands, StagehandSelectionManager, MyShow)
        ' The cue factory needs _allStagehands, so this comes after the stagehand list is
        ' captured.
        _cues = New Models.FilterableCues(MyShow.Cues, New Models.CueViewModelFactory(MyShow.PlaybackManager, _allStagehands, MyShow.Cues, MyShow.Presets))

        ' Command groups.
        FileCommands = New Commands.FileCommands.FileCommands(MyShow, StagehandSelectionManager, _allStagehands)
        ' CueCommands takes its selection from MyShow.CueSelectionManager rather than the
        ' stagehand selection, and acts on the filtered cues.
        CueCommands = New Commands.CueCommands.CueCommands(MyShow.CueSelectionManager, MyShow.Cues, MyShow.Stagehands, MyShow.PlaybackManager, _cues.Filtered)
        StagehandCommands = New Commands.StagehandCommands.StagehandCommands(StagehandSelectionManager, MyShow.PlaybackManager)
        StagehandCreationCommands = New Commands.StagehandCreationCommands.StagehandCreationCommands(MyShow.Stagehands)
        ' Spike commands work on the filtered stagehands together with the shared selection and
        ' the authorization provider.
        SpikeCommands = New Commands.SpikeCommands.SpikeCommands(authProvider, FilterableStagehands.Filtered, StagehandSelectionManager)
        GroupChildrenCommands = New Commands.GroupChildrenCommands.GroupChildrenCommands(MyShow.Stagehands, authProvider)
        SelectFilteredStagehandsCmd = New Commands.SelectFilteredStagehandsCommand(StagehandSelectionManager, FilterableStagehands.Filtered)
        SelectStagehandsInCueCmd = New Commands.StagehandCommands.SelectStagehandsInCueCommand(StagehandSelectionManager)
        ' The shared Instance is assigned here because the four menu commands below are copied
        ' from it, and JogVM and CuesVM also receive it.
        Commands.BrararenCommands.Instance = New Commands.BrararenCommands(MyShow, _allStagehands, StagehandSelectionManager)
        ConnectAllCmd = Commands.BrararenCommands.Instance.ConnectAllCmd
        DisconnectAllCmd = Commands.BrararenCommands.Instance.DisconnectAllCmd
        ImportMotorCmd = Commands.BrararenCommands.Instance.ImportMotorCmd
        ExportMotorCmd = Commands.BrararenCommands.Instance.ExportMotorCmd

        ' Workspace view models.
        JogVM = New ViewModels.JogControlViewModel(StagehandSelectionManager, FilterableStagehands, ModelManager.Instance.StagehandTagManager, MyShow.Stagehands,
                                                    StagehandCommands, GroupChildrenCommands, Commands.BrararenCommands.Instance, SpikeCommands,
                                                    CType(CueCommands.SoftStopCmd, Commands.CueCommands.SoftStopCommand), authProvider, StagehandCreationCommands, MyShow.PlaybackManager)
        ' Needs both selection managers and the command groups, which is why it is built after all
        ' of them.
        CuesVM = New ViewModels.CuesControlViewModel(FilterableStagehands.Filtered, _cues, StagehandSelectionManager, CueCommands, StagehandCommands,
                                                     Commands.BrararenCommands.Instance, SpikeCommands, GroupChildrenCommands, StagehandCreationCommands,
                                                     authProvider, MyShow.CueSelectionManager, MyShow.PlaybackManager)
        ' Uses StageVisualVM and FilterableStagehands, so it must follow both.
        PresetsVM = New ViewModels.Presets.PresetsControlVM(MyShow.Presets, StageVisualVM, MyShow.PlaybackManager, FilterableStagehands)
        ' The presets control is created in code and handed to the view model, not declared in
        ' this window's XAML.
        PresetsVM.Control = New Controls.Presets.PresetsControl()

        ' The Showstopper console's buttons run the cue commands; its jog buttons jog what the jog
        ' workspace selects.
        MyShow.ShowstopperNet.Listener = New ShowstopperNetListener(CueCommands)
        ' JogVM must already exist here, since it is handed over as the jog manager provider.
        MyShow.ShowstopperNet.JogManagerProvider = JogVM

        InitializeComponent()

        ' Set after InitializeComponent because ctlMotorEditor exists only once the XAML is
        ' loaded. The same Show serves as stagehand, cue and stage provider. OnPropertyEditorClick
        ' copies this view model for its pop-out.
        ctlMotorEditor.DataContext = New ViewModels.MotorEditorViewModel With {
            .SelectionManager = StagehandSelectionManager,
            .AuthProvider = authProvider,
            .StagehandCommands = StagehandCommands,
            .GroupChildrenCommands = GroupChildrenCommands,
            .StagehandProvider = MyShow,
            .CueProvider = MyShow,
            .StageProvider = MyShow}

        ' CueCommands first: setting PlaybackManager builds each playback's view model with them.
        CueJog.playbacksControl.CueCommands = CueCommands
        CueJog.playbacksControl.PlaybackManager = MyShow.PlaybackManager
        ' The docked stage view is StageVisualVM's MainStageControl, while the viewer pop-outs
        ' request controls from CreateStageControl.
        CueJog.modelControl.Content = StageVisualVM.MainStageControl
        CueJog.ControlDevicesPanel.MyShow = MyShow
        ' The CDS console: its controls jog what the jog workspace selects, its ports run the playbacks.
        CueJog.ControlDevicesPanel.ConsoleManagerVM = New ViewModels.ConsoleManagerVM(
            New SpikemarkCore.ConsoleManager(MyShow.PlaybackManager, New SpikemarkCore.ConsoleControlsManager(New SpikemarkCore.Jogging.JogModule(JogVM))), CueCommands)
        ' The console's E-stop is a node of each show's Showstopper.
        AddHandler MyShow.PropertyChanged, Sub(sender, e) If e.PropertyName = "Showstopper" Then MyShow.Showstopper.AddNodeProvider(CueJog.ControlDevicesPanel.ConsoleManagerVM.ConsoleManager.ConsoleControlsManager)
        ' Binds to the ModelManager singleton, as does the E-stop pop-out opened from the menu.
        CueJog.AddressableEStopPanel.DataContext = ModelManager.Instance
        ' CuesControl takes CuesVM in its constructor, and the library control gets only
        ' StagehandCommands.
        CueJog.CuesContent.Content = New Controls.CuesControl(CuesVM)
        CueJog.LibraryContent.Content = New Controls.Library.MachineLibraryControl(StagehandCommands)
        _cueGrid = New Controls.CueGrid.CueGridControl(StagehandSelectionManager)
        CueJog.CueGridContent.Content = _cueGrid
        ' The filter gets the source to filter, the tag manager with its tags, and the shared
        ' selection. OnModelManagerPropertyChanged later replaces TagManager and Tags but leaves
        ' the rest.
        With CueJog.StagehandFilter
            .Filters = Controls.StagehandFilters.Filters
            .FilterableSource = FilterableStagehands
            .TagManager = ModelManager.Instance.StagehandTagManager
            .Tags = ModelManager.Instance.StagehandTagManager.Tags
            .AuthProvider = authProvider
            .SelectionManager = StagehandSelectionManager
        End With
        ' Subscribed after the filter and JogVM are wired, because the handler writes to both.
        AddHandler ModelManager.Instance.PropertyChanged, AddressOf OnModelManagerPropertyChanged

        ' The window is its own DataContext, so XAML bindings reach the command and view model
        ' properties declared below.
        DataContext = Me
    End Sub

    ''' <summary>
    ''' The program's start: once the window is shown, the default show from the registry, or the
    ''' starter show, is loaded once, in the simulation mode saved at the last exit. Loading
    ''' restores the layout into this window and reopens the pop-outs it owns, which needs the
    ''' window shown.
    ''' </summary>
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Set before StuffShow runs, so the mode is already in place while the show loads.
        MyShow.CueSelectionManager.IsSimulating = AppPreferences.Instance.GetIsSimulating()
        ' OpenFileCmd is cast to OpenCommand for StuffShow, so this throws InvalidCastException if
        ' FileCommands ever exposes another command type there.
        My.Application.StuffShow(CType(FileCommands.OpenFileCmd, Commands.FileCommands.OpenCommand))
    End Sub

    ''' <summary>
    ''' A loaded show brings its own tag manager; the jog workspace and the filter follow it.
    ''' </summary>
    Private Sub OnModelManagerPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Other ModelManager properties are ignored, since only a replaced tag manager needs
        ' rewiring.
        If e.PropertyName <> "StagehandTagManager" Then Return
        Dim tagManager = ModelManager.Instance.StagehandTagManager
        ' JogVM, the filter's TagManager and its Tags list are all taken from the same new
        ' instance, so none of them keeps the previous show's tags.
        JogVM.TagManager = tagManager
        CueJog.StagehandFilter.TagManager = tagManager
        CueJog.StagehandFilter.Tags = tagManager.Tags
    End Sub

#Region "Properties"

    ''' <summary>
    ''' These properties are assigned once in the constructor, before DataContext is set, so
    ''' bindings read their final values.
    ''' </summary>
    Public ReadOnly Property MyShow As SpikemarkCore.Show
    Public ReadOnly Property FilterableStagehands As Models.FilterableStagehands
    Public ReadOnly Property StagehandSelectionManager As ViewModels.StagehandSelectionManager
    Public ReadOnly Property WorkspaceManager As New Models.WorkspaceManager()
    ''' <summary>
    ''' Motor ids in the order the load cell overview lists them; WindowLayoutManager saves it.
    ''' </summary>
    Public ReadOnly Property LoadCellSaveOrder As New List(Of Guid)
    Public ReadOnly Property StageVisualVM As ViewModels.StageVisuals.StageVisualManager

    Public ReadOnly Property JogVM As ViewModels.JogControlViewModel
    Public ReadOnly Property CuesVM As ViewModels.CuesControlViewModel
    Public ReadOnly Property PresetsVM As ViewModels.Presets.PresetsControlVM

    Public ReadOnly Property FileCommands As Commands.FileCommands.FileCommands
    Public ReadOnly Property CueCommands As Commands.CueCommands.CueCommands
    Public ReadOnly Property StagehandCommands As Commands.StagehandCommands.StagehandCommands
    Public ReadOnly Property StagehandCreationCommands As Commands.StagehandCreationCommands.StagehandCreationCommands
    Public ReadOnly Property SpikeCommands As Commands.SpikeCommands.SpikeCommands
    Public ReadOnly Property GroupChildrenCommands As Commands.GroupChildrenCommands.GroupChildrenCommands

    ''' <summary>
    ''' The tag commands of the stagehand filter, whose tag list is the selected tag.
    ''' </summary>
    Public ReadOnly Property TagCommands As Commands.TagCommands.TagCommands
        Get
            ' Goes through CueJog, which InitializeComponent creates, so reading this earlier
            ' throws a NullReferenceException. The filter owns the returned instance.
            Return CueJog.StagehandFilter.TagCommands
        End Get
    End Property

    Public ReadOnly Property SelectFilteredStagehandsCmd As ICommand
    Public ReadOnly Property SelectStagehandsInCueCmd As ICommand
    ''' <summary>
    ''' These commands and OpenShortcutsHelpCmd are created by property initializers, which run
    ''' before the constructor body, and they take no show state.
    ''' </summary>
    Public ReadOnly Property EditShowstopperNodesCmd As ICommand = New Commands.ShowstopperCommands.EditShowstopperNodesCommand()
    Public ReadOnly Property EditShowStopperGroupNodesCmd As ICommand = New Commands.ShowstopperCommands.EditShowStopperGroupNodesCommand()
    Public ReadOnly Property LaunchStageEditorCmd As ICommand = New Commands.LaunchStageEditorCommand()
    Public ReadOnly Property TriggerToolboxCmd As ICommand = New Commands.TriggerToolboxCommand()
    ''' <summary>
    ''' These four are copied from BrararenCommands.Instance in the constructor.
    ''' </summary>
    Public ReadOnly Property ConnectAllCmd As ICommand
    Public ReadOnly Property DisconnectAllCmd As ICommand
    Public ReadOnly Property ImportMotorCmd As ICommand
    Public ReadOnly Property ExportMotorCmd As ICommand
    Public ReadOnly Property OpenShortcutsHelpCmd As ICommand = New OpenShortcutsHelpWindowCommand()

#End Region

#Region "Windows the menus open"

    ''' <summary>
    ''' Owned and modeless: the window stays above this one and closes or minimizes with it, and
    ''' Show returns at once.
    ''' </summary>
    Private Sub ShowOwned(wnd As Window)
        wnd.Owner = Me
        wnd.Show()
    End Sub

    ''' <summary>
    ''' The selected stagehand's movement in the selected cue, or Nothing.
    ''' </summary>
    Private Function SelectedMovement() As SpikemarkCore.Movements.Movement
        ' Reads both selections at call time, so the result follows whatever is selected when the
        ' menu is clicked.
        Dim cue = MyShow.CueSelectionManager.SelectedCue
        Dim stagehandVm = StagehandSelectionManager.SelectedStagehand
        If cue Is Nothing OrElse stagehandVm Is Nothing Then Return Nothing
        ' Matches by reference on the backing stagehand, not the view model. If the cue holds
        ' several movements for that stagehand, the first one from GetChildrenOfType wins.
        Return cue.GetChildrenOfType(Of SpikemarkCore.Movements.Movement)().FirstOrDefault(Function(move) move.Stagehand Is stagehandVm.BackingStagehand)
    End Function

    ''' <summary>
    ''' The timings are written to the selected cue only when the window is closed with OK.
    ''' </summary>
    Private Sub OnCueTimingClick(sender As Object, e As RoutedEventArgs)
        Dim cue = MyShow.CueSelectionManager.SelectedCue
        If cue Is Nothing Then Return
        ' The second argument is True unless the show is in run-only mode.
        Dim dlg As New CueTimingWindow(New ViewModels.CueCRUDVM(cue), Not MyShow.RunOnlyMode) With {.Owner = Me}
        ' ShowDialog returns a nullable Boolean; comparing it with True treats both False and
        ' Nothing as a cancel, which leaves the cue unchanged.
        If dlg.ShowDialog() = True Then dlg.CueVM.UpdateCue()
    End Sub

    ''' <summary>
    ''' Reorders the stagehand columns of the cue grid.
    ''' </summary>
    Private Sub OnStagehandDisplayOrderClick(sender As Object, e As RoutedEventArgs)
        ' Modal, and its result is ignored, so any reordering comes from what the dialog does to
        ' the LogicController itself.
        Dim dlg As New StagehandDisplayOrderEditor(_cueGrid.LogicController) With {.Owner = Me}
        dlg.ShowDialog()
    End Sub

    ''' <summary>
    ''' Edits the labels of the motors the jog panel is jogging; other jog panels have none.
    ''' </summary>
    Private Sub OnEditJogLabelsClick(sender As Object, e As RoutedEventArgs)
        Dim motorsJog = TryCast(JogVM.ManualJogControl.DataContext, ViewModels.ManualJog.MotorsJogVM)
        If motorsJog Is Nothing Then Return
        ' The dialog starts from the current labels, and they are applied only when it closes with
        ' OK.
        Dim dlg As New EditJogLabelsDialog(motorsJog.ForwardLabel, motorsJog.ReverseLabel) With {.Owner = Me}
        If dlg.ShowDialog() = True Then motorsJog.SetLabels(dlg.ForwardLabel, dlg.ReverseLabel)
    End Sub

    ''' <summary>
    ''' Opens the drive statistics of the selected stagehand's movement in the selected cue.
    ''' </summary>
    Private Sub OnAnalyzeMovementClick(sender As Object, e As RoutedEventArgs)
        ' A new command is made per click. The movement, possibly Nothing, goes through
        ' CanExecute, and Execute runs only if that returns True.
        Dim analyzeCmd As New Commands.CueCommands.AnalyzeMovementCommand(MyShow.PlaybackManager)
        Dim move = SelectedMovement()
        If analyzeCmd.CanExecute(move) Then analyzeCmd.Execute(move)
    End Sub

    ''' <summary>
    ''' Each of these show-control dialogs opens modeless through ShowOwned, so several can be open
    ''' at once and each click opens a new instance.
    ''' </summary>
    Private Sub OnWatchoutClick(sender As Object, e As RoutedEventArgs)
        ShowOwned(New WatchoutDialog())
    End Sub

    Private Sub OnUdpShowControlClick(sender As Object, e As RoutedEventArgs)
        ShowOwned(New UDPShowControlDialog())
    End Sub

    Private Sub OnPosiStageNetClick(sender As Object, e As RoutedEventArgs)
        ShowOwned(New PosiStageNetDialog())
    End Sub

    Private Sub OnOpenSoundControlClick(sender As Object, e As RoutedEventArgs)
        ShowOwned(New OpenSoundControlDialog())
    End Sub

    Private Sub OnOscInputTriggerClick(sender As Object, e As RoutedEventArgs)
        ' Receives MyShow.OSCTrigger as it is at click time.
        ShowOwned(New OSCInputTriggerConfig(MyShow.OSCTrigger))
    End Sub

    Private Sub OnOscResponseClick(sender As Object, e As RoutedEventArgs)
        ShowOwned(New OSCResponseDialog())
    End Sub

    Private Sub OnConsoleSettingsClick(sender As Object, e As RoutedEventArgs)
        ' The console view model opens its own settings, not this window.
        CueJog.ControlDevicesPanel.ConsoleManagerVM.OpenConsoleSettings()
    End Sub

    Private Sub OnGetPendantLogClick(sender As Object, e As RoutedEventArgs)
        Dim dlg As New GetPendantLogDlg()
        ' The handler is attached before the dialog is shown, and the lambda captures dlg so
        ' ShowPendantResult closes the same dialog that raised the result.
        AddHandler dlg.GetPenLogResult, Sub(result) ShowPendantResult(dlg, result)
        ShowOwned(dlg)
    End Sub

    Private Sub OnRebootPendantClick(sender As Object, e As RoutedEventArgs)
        Dim dlg As New CommunicateWithPendantDlg()
        AddHandler dlg.GetPenComResult, Sub(result) ShowPendantResult(dlg, result)
        ShowOwned(dlg)
        ' Started after Show, so the dialog is visible while the reboot runs; the outcome arrives
        ' through GetPenComResult.
        dlg.Reboot()
    End Sub

    Private Sub OnShutdownPendantClick(sender As Object, e As RoutedEventArgs)
        Dim dlg As New CommunicateWithPendantDlg()
        AddHandler dlg.GetPenComResult, Sub(result) ShowPendantResult(dlg, result)
        ShowOwned(dlg)
        ' Same flow as the reboot handler, but calling Shutdown.
        dlg.Shutdown()
    End Sub

    Private Sub OnUpdatePendantFirmwareClick(sender As Object, e As RoutedEventArgs)
        Dim dlg As New UpdatePendantFirmware()
        AddHandler dlg.UpdatePenFirmwareResult, Sub(result) ShowPendantResult(dlg, result)
        ShowOwned(dlg)
    End Sub

    ''' <summary>
    ''' The pendant dialogs only show progress and report their result once; an empty result
    ''' means done without a message (the pendant log lands on the Desktop).
    ''' </summary>
    Private Sub ShowPendantResult(dlg As Window, result As String)
        ' Closes first, so the message box appears once the progress dialog is gone. The closed
        ' dialog's Title still captions the box.
        dlg.Close()
        If result <> "" Then MessageBox.Show(Me, result, dlg.Title)
    End Sub

    Private Sub OnLoginPopupClick(sender As Object, e As RoutedEventArgs)
        ' Modal, and the handler ignores the returned result.
        Dim dlg As New LoginPopup With {.Owner = Me}
        dlg.ShowDialog()
    End Sub

    Private Sub OnLogoutPopupClick(sender As Object, e As RoutedEventArgs)
        Dim dlg As New LogoutPopup With {.Owner = Me}
        dlg.ShowDialog()
    End Sub

    ''' <summary>
    ''' Logs on; an administrator turns authentication on, or leaves run-only mode.
    ''' </summary>
    Private Sub OnLogOnClick(sender As Object, e As RoutedEventArgs)
        ' The normal logon path; OnDisableAuthenticationClick opens the same window with True.
        Dim dlg As New LogIn(False) With {.Owner = Me}
        dlg.ShowDialog()
    End Sub

    Private Sub OnDisableAuthenticationClick(sender As Object, e As RoutedEventArgs)
        Dim dlg As New LogIn(True) With {.Owner = Me}
        dlg.ShowDialog()
    End Sub

    Private Sub OnUserManagementClick(sender As Object, e As RoutedEventArgs)
        ' The user and role management windows open modeless and owned.
        ShowOwned(New UserManagementWindow())
    End Sub

    Private Sub OnRoleManagementClick(sender As Object, e As RoutedEventArgs)
        ShowOwned(New RoleManagmentWindow())
    End Sub

    Private Sub OnLogViewerClick(sender As Object, e As RoutedEventArgs)
        ShowOwned(New LogViewer())
    End Sub

    Private Sub OnAddLogEntryClick(sender As Object, e As RoutedEventArgs)
        Dim dlg As New AddLogEntryDialog With {.Owner = Me}
        ' The text goes to the activity log under the "Log Entry" title only when the dialog
        ' returns True.
        If dlg.ShowDialog() = True Then ActivityLog.LogInfo("Log Entry", dlg.EntryText)
    End Sub

    Private Sub OnStageModelViewerClick(sender As Object, e As RoutedEventArgs)
        ' The viewer is filled from CreateStageControl, not from the MainStageControl docked in
        ' this window.
        ShowOwned(New StageModelViewer With {.Content = StageVisualVM.CreateStageControl()})
    End Sub

    ' The pop-outs below are opened as WindowLayoutManager.Load reopens them.

    Private Sub OnStageModelViewerNewClick(sender As Object, e As RoutedEventArgs)
        ShowOwned(New StageModelViewerNew With {.CurrentView = StageVisualVM.CreateStageControl()})
    End Sub

    Private Sub OnPropertyEditorClick(sender As Object, e As RoutedEventArgs)
        Dim propertyEditor As New ViewModels.MotorEditorViewModel
        ' The pop-out gets its own MotorEditorViewModel filled by CopyFrom from the docked one.
        ' The CType throws if the docked DataContext has been set to another type.
        propertyEditor.CopyFrom(CType(ctlMotorEditor.DataContext, ViewModels.MotorEditorViewModel))
        Dim propertyWindow As New PropertyEditorWindow
        propertyWindow.MotorEditor.DataContext = propertyEditor
        ShowOwned(propertyWindow)
    End Sub

    Private Sub OnPlaybacksWindowClick(sender As Object, e As RoutedEventArgs)
        Dim playbackWindow As New PlaybacksWindow
        ' CueCommands is set before PlaybackManager, the same order the constructor uses for the
        ' docked playbacks control.
        playbackWindow.playbacksControl.CueCommands = CueCommands
        playbackWindow.playbacksControl.PlaybackManager = MyShow.PlaybackManager
        ShowOwned(playbackWindow)
    End Sub

    Private Sub OnCueControlClick(sender As Object, e As RoutedEventArgs)
        ShowOwned(New CueControlWindow(CueCommands))
    End Sub

    Private Sub OnLoadCellsClick(sender As Object, e As RoutedEventArgs)
        ' Built over the filtered stagehands and the shared selection, like the jog and cue
        ' workspaces.
        ShowOwned(New LoadCellsOverview(New ViewModels.LoadCellOverviewViewModel(FilterableStagehands.Filtered, StagehandSelectionManager)))
    End Sub

    Private Sub OnControlDevicesClick(sender As Object, e As RoutedEventArgs)
        Dim controlDevicesPopOut As New ControlDevicesPopOut
        ' The pop-out's inner panel needs the show, as the docked ControlDevicesPanel gets it in
        ' the constructor.
        controlDevicesPopOut.ControldDevPopOut.MyShow = MyShow
        ShowOwned(controlDevicesPopOut)
    End Sub

    Private Sub OnEStopClick(sender As Object, e As RoutedEventArgs)
        Dim showstopperWindow As New AddressableEStopPopOut
        ' Bound to the ModelManager singleton, like the docked E-stop panel.
        showstopperWindow.AddressableEStopPopOut.DataContext = ModelManager.Instance
        ShowOwned(showstopperWindow)
    End Sub

    Private Sub OnAboutClick(sender As Object, e As RoutedEventArgs)
        Dim dlg As New AboutWindow With {.Owner = Me}
        dlg.ShowDialog()
    End Sub

#End Region

End Class

Partial Public Class ZENLETIXColorPicker : Inherits Window


    ''' <summary>
    ''' The caller supplies the view model, which becomes DataContext after InitializeComponent so
    ''' bindings resolve against it.
    ''' </summary>
    Public Sub New(colorPickerVM As ColorPickerVM)
        InitializeComponent()
        DataContext = colorPickerVM
    End Sub

End Class

#Region "Commands"
''' <summary>
''' Always executable. Since CanExecute is constant, CanExecuteChanged is never raised.
''' </summary>
Public Class OpenShortcutsHelpWindowCommand : Implements ICommand

    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
        Return True
    End Function

    Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

    Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
        ActivityLog.LogInfo("Open Shortcuts Help Window Command", "Execute")
        ' Modal and centered on Application.Current.MainWindow, so the command needs no reference
        ' to the window that binds it.
        Dim cmndwindow As New CommandsHelpWindow With {
            .Owner = Application.Current.MainWindow,
            .WindowStartupLocation = WindowStartupLocation.CenterOwner}
        cmndwindow.ShowDialog()
    End Sub

    ''' <summary>
    ''' Gives the command a fixed display name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "Commands Help Window Command"
    End Function
End Class
#End Region
