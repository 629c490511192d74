' Ties the current stagehand selection to two swappable pieces of UI: a manual jog panel and a
' quick cue panel. When the selection manager's SelectedStagehands collection changes, the
' selection is wrapped in an IdentityStagehandList and passed down a fixed chain of ManualJogVM
' handlers. The chain picks the current handler, whose Control becomes ManualJogControl. The same
' list then rebuilds the QuickCueManager, its control and its QuickCueViewModel, and the chosen
' playback carries over. The constructor order matters: the chain and TagCommands must exist
' before the selection manager is assigned, because that setter builds dependent objects and
' starts listening for selection changes.
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports Zenletix.SpikemarkWPF.Commands.StagehandCreationCommands
Imports System.Windows.Controls.UserControl
Imports Zenletix.SpikemarkWPF.ViewModels.ManualJog
Imports Zenletix.SpikemarkWPF.Commands
Imports System.Windows.Shapes
Imports System.Windows.Input
Imports Zenletix.SpikemarkWPF.Commands.StagehandCommands
Imports System.Windows.Controls
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Jogging
Imports Zenletix.SpikemarkWPF.Models
Imports Zenletix.SpikemarkWPF.Commands.SpikeCommands
Imports Zenletix.SpikemarkWPF.Commands.GroupChildrenCommands
Imports Zenletix.SpikemarkWPF.Commands.CueCommands
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports Zenletix.SpikemarkWPF.Commands.TagCommands

Namespace ViewModels
    ''' <summary>
    ''' Serves as the tag, jog manager and quick cue manager provider for other components, through
    ''' the three interfaces it implements.
    ''' </summary>
    Public Class JogControlViewModel : Inherits BaseViewModel : Implements ISelectedTagProvider, IJogManagerProvider, IQuickCueManagerProvider
        Public Sub New(ByVal selectionManager As IStagehandSelectionManager, ByVal stagehandList As FilterableStagehands, ByVal tagManager As StagehandTagManager, ByVal groupProvider As IMotorGroupProvider, ByVal commands As StagehandCommands, ByVal groupChildrenCommands As GroupChildrenCommands, ByVal brararenCommands As BrararenCommands, ByVal spikeCommands As SpikeCommands, ByVal softStopCmd As SoftStopCommand, ByVal authProvider As IAuthorizationProvider, ByVal stagehandCreationCommands As StagehandCreationCommands, ByVal playbackManager As IPlaybackManager)
            MyBase.New(False)

            ' Runs first so that _jogHandlerHead and a current handler exist before any selection
            ' change can reach SelectedStagehandsChanged.
            InitJogHandlerChain()

            ' TagCommands must be created before the SelectionManager and TagManager setters run,
            ' because both setters call TagCommands.UpdateCommands.
            TagCommands = New TagCommands(Me, selectionManager)

            ' This goes through the property setter. The setter creates MultiStagehandEditor and
            ' ClearSelectionCmd and subscribes SelectedStagehandsChanged to the new manager's
            ' collection.
            Me.SelectionManager = selectionManager
            FilterableStagehandList = stagehandList
            Me.TagManager = tagManager
            MotorGroupProvider = groupProvider
            Me.Commands = commands
            Me.GroupChildrenCommands = groupChildrenCommands
            Me.BrararenCommands = brararenCommands
            Me.SpikeCommands = spikeCommands
            _softStop = softStopCmd
            Me.AuthProvider = authProvider
            Me.StagehandCreationCommands = stagehandCreationCommands
            _playbackManager = playbackManager

            ' No manager exists yet and no list is passed, so this takes the empty branch. It
            ' builds a QuickCueManager from Nothing with no predecessor and does not try to read
            ' an earlier playback.
            Me.CreateNewQuickCue()

            Me.LoadSpikeInQCCmd = New LoadSpikeIntoQuickCueCommand(Me)
            ' The routed command field is Shared, so LoadSpikeInQC returns the same field on every
            ' instance. The execute and can-execute handlers passed here forward to
            ' LoadSpikeInQCCmd, which is created on the line above.
            BrararenCommands.RegisterCommand(_loadSpikeInQC, "LoadSpikeInQC", "Load Spike", Nothing, AddressOf ExecuteLoadSpikeInQC, AddressOf CanExecuteLoadSpikeInQC)
        End Sub

        Public Event QuickCueManagerChanged() Implements IQuickCueManagerProvider.QuickCueManagerChanged

        Private _control As Control
        Private _selectionManager As StagehandSelectionManager
        Private _filterableStagehandList As FilterableStagehands
        Private _multiStagehandEditor As SelectedStagehandsViewModel
        Private _tagManager As StagehandTagManager
        Private _commands As StagehandCommands
        Private _clearSelectedCmd As ClearStagehandSelectionCommand
        Private _selectedExistingTag As Tag(Of StagehandVM)
        Private _selectedCommonTag As Tag(Of StagehandVM)
        Private _manualJogControl As UserControl
        Private _jogHandlerHead As ManualJogVM
        Private _currentJogHandler As ManualJogVM
        Private _softStop As SoftStopCommand
        Private _playbackManager As IPlaybackManager
        Private _brararenCommands As BrararenCommands
        Private _spikeCommands As SpikeCommands
        Private _stagehandCreationCommands As StagehandCreationCommands
        Private _quickCueControl As UserControl
        Private _quickCueManager As QuickCueManager

        Private Property LoadSpikeInQCCmd As ICommand
        Private Shared _loadSpikeInQC As RoutedUICommand
        Public ReadOnly Property LoadSpikeInQC As RoutedUICommand
            Get
                Return _loadSpikeInQC
            End Get
        End Property
        Sub ExecuteLoadSpikeInQC(sender As Object, e As ExecutedRoutedEventArgs)
            ' Hands the routed command's parameter unchanged to the LoadSpikeIntoQuickCueCommand
            ' built in the constructor.
            Me.LoadSpikeInQCCmd.Execute(e.Parameter)
        End Sub
        Sub CanExecuteLoadSpikeInQC(sender As Object, e As CanExecuteRoutedEventArgs)
            e.CanExecute = LoadSpikeInQCCmd.CanExecute(e.Parameter)
            ' Marking the query handled stops the routing here, so this view model's answer is the
            ' final one.
            e.Handled = True
        End Sub

        Private _authProvider As IAuthorizationProvider
        Public Property AuthProvider As IAuthorizationProvider
            Get
                Return _authProvider
            End Get
            Private Set(ByVal value As IAuthorizationProvider)
                _authProvider = value
                NotifyPropertyChanged("AuthProvider")
            End Set
        End Property
        Private _tagCommands As TagCommands
        Public Property TagCommands As TagCommands
            Get
                Return _tagCommands
            End Get
            Set(value As TagCommands)
                If _tagCommands IsNot value Then
                    _tagCommands = value
                    NotifyPropertyChanged("TagCommands")
                End If
            End Set
        End Property

        Public Property Control As Control
            Get
                Return _control
            End Get
            Set(ByVal value As Control)
                If value IsNot _control Then
                    _control = value
                    ' The view binds to this view model as soon as it is assigned. The value must
                    ' not be Nothing, because its DataContext is set without a check.
                    _control.DataContext = Me
                    NotifyPropertyChanged("Control")
                End If
            End Set
        End Property


        Public Property SelectionManager As IStagehandSelectionManager
            Get
                Return _selectionManager
            End Get
            Set(ByVal value As IStagehandSelectionManager)
                If value IsNot _selectionManager Then
                    ' The handler is detached from the outgoing manager before the field changes.
                    ' InitSelectionDependentProperties then attaches it to the new manager, so
                    ' only one collection drives jog and quick cue updates.
                    If _selectionManager IsNot Nothing Then
                        RemoveHandler _selectionManager.SelectedStagehands.CollectionChanged, AddressOf SelectedStagehandsChanged
                    End If

                    _selectionManager = value

                    InitSelectionDependentProperties()
                    NotifyPropertyChanged("SelectionManager")
                End If
            End Set
        End Property
        Private _MotorGroupProvider As IMotorGroupProvider
        ''' <summary>
        ''' This setter raises no notification. The provider is only read when
        ''' SelectedStagehandsChanged builds the next IdentityStagehandList, so a new provider takes
        ''' effect on the next selection change.
        ''' </summary>
        Public Property MotorGroupProvider As IMotorGroupProvider
            Get
                Return _MotorGroupProvider
            End Get
            Set(value As IMotorGroupProvider)
                _MotorGroupProvider = value
            End Set
        End Property


        Public Property FilterableStagehandList As FilterableStagehands
            Get
                Return _filterableStagehandList
            End Get
            Set(ByVal value As FilterableStagehands)
                If value IsNot _filterableStagehandList Then
                    _filterableStagehandList = value
                    NotifyPropertyChanged("FilterableStagehandList")
                End If
            End Set
        End Property

        Public Property Commands As StagehandCommands
            Get
                Return _commands
            End Get
            Set(ByVal value As StagehandCommands)
                If value IsNot _commands Then
                    _commands = value
                    NotifyPropertyChanged("Commands")
                End If
            End Set
        End Property
        Private _groupChildrenCommands As GroupChildrenCommands
        Public Property GroupChildrenCommands As GroupChildrenCommands
            Get
                Return _groupChildrenCommands
            End Get
            Set(value As GroupChildrenCommands)
                If value IsNot _groupChildrenCommands Then
                    _groupChildrenCommands = value
                    NotifyPropertyChanged("GroupChildrenCommands")
                End If
            End Set
        End Property
        Public Property BrararenCommands As BrararenCommands
            Get
                Return _brararenCommands
            End Get
            Set(ByVal value As BrararenCommands)
                If _brararenCommands IsNot value Then
                    _brararenCommands = value
                    NotifyPropertyChanged("BrararenCommands")
                End If
            End Set
        End Property

        Public Property StagehandCreationCommands As StagehandCreationCommands
            Get
                Return _stagehandCreationCommands
            End Get
            Set(ByVal value As StagehandCreationCommands)
                If value IsNot _stagehandCreationCommands Then
                    _stagehandCreationCommands = value
                    NotifyPropertyChanged("StagehandCreationCommands")
                End If
            End Set
        End Property

        Public Property SpikeCommands As SpikeCommands
            Get
                Return _spikeCommands
            End Get
            Set(ByVal value As SpikeCommands)
                If _spikeCommands IsNot value Then
                    _spikeCommands = value
                    NotifyPropertyChanged("SpikeCommands")
                End If
            End Set
        End Property

        Public Property TagManager As StagehandTagManager Implements ISelectedTagProvider.TagManager
            Get
                Return _tagManager
            End Get
            Set(ByVal Value As StagehandTagManager)
                If Value IsNot _tagManager Then
                    _tagManager = Value

                    ' Swapping the tag manager refreshes TagCommands against the current selection
                    ' manager.
                    InitTagManagerDependentProperties()
                    NotifyPropertyChanged("TagManager")
                End If
            End Set
        End Property


        Public Property MultiStagehandEditor As SelectedStagehandsViewModel
            Get
                Return _multiStagehandEditor
            End Get
            Set(ByVal value As SelectedStagehandsViewModel)
                If value IsNot _multiStagehandEditor Then
                    _multiStagehandEditor = value
                    NotifyPropertyChanged("MultiStagehandEditor")
                End If
            End Set
        End Property

        Public Property SelectedExistingTag As Tag(Of StagehandVM) Implements ISelectedTagProvider.SelectedExistingTag
            Get
                Return _selectedExistingTag
            End Get
            Set(ByVal Value As Tag(Of StagehandVM))
                If Value IsNot _selectedExistingTag Then
                    _selectedExistingTag = Value
                    NotifyPropertyChanged("SelectedExistingTag")
                End If
            End Set
        End Property

        Public Property SelectedCommonTag As Tag(Of StagehandVM) Implements ISelectedTagProvider.SelectedCommonTag
            Get
                Return _selectedCommonTag
            End Get
            Set(ByVal Value As Tag(Of StagehandVM))
                If Value IsNot _selectedCommonTag Then
                    _selectedCommonTag = Value
                    NotifyPropertyChanged("SelectedCommonTag")
                End If
            End Set
        End Property

        Public Property ClearSelectionCmd As ClearStagehandSelectionCommand
            Get
                Return _clearSelectedCmd
            End Get
            Set(ByVal value As ClearStagehandSelectionCommand)
                If value IsNot _clearSelectedCmd Then
                    _clearSelectedCmd = value
                    NotifyPropertyChanged("ClearSelectionCmd")
                End If
            End Set
        End Property

        Public Property ManualJogControl As UserControl
            Get
                Return _manualJogControl
            End Get
            Set(ByVal value As UserControl)
                If value IsNot _manualJogControl Then
                    _manualJogControl = value
                    NotifyPropertyChanged("ManualJogControl")
                End If
            End Set
        End Property

        Public Property QuickCueControl As UserControl
            Get
                Return _quickCueControl
            End Get
            Set(value As UserControl)
                If value IsNot _quickCueControl Then
                    _quickCueControl = value
                    NotifyPropertyChanged("QuickCueControl")
                End If
            End Set
        End Property

        Public Property QuickCueManager As QuickCueManager Implements IQuickCueManagerProvider.QuickCueManager
            Get
                Return _quickCueManager
            End Get
            Set(value As QuickCueManager)
                If value IsNot _quickCueManager Then
                    _quickCueManager = value
                    NotifyPropertyChanged("QuickCueManager")
                    ' Besides the normal property notification, the provider event fires so that
                    ' holders of IQuickCueManagerProvider can re-read the manager.
                    RaiseEvent QuickCueManagerChanged()
                End If
            End Set
        End Property


        ''' <summary>
        ''' Retrieves the Manual Jog View Model for the current set of stagehands. Receiving
        ''' a new value unsubscribes the local event handlers for the previous jog manager
        ''' and subscribes them to the new one.
        ''' </summary>
        Private Property CurrentJogHandler As ManualJogVM
            Get
                Return _currentJogHandler
            End Get

            Set(ByVal value As ManualJogVM)
                ' The outgoing handler's jog is ended before the swap. This also happens when the
                ' chain returns the same handler again: it is ended, unhooked and then hooked
                ' again.
                If _currentJogHandler IsNot Nothing Then _currentJogHandler.EndJog()
                If _currentJogHandler IsNot Nothing Then RemoveHandler _currentJogHandler.PropertyChanged, AddressOf HandleCurrentJogHandlerPropertyChanged

                _currentJogHandler = value

                If _currentJogHandler IsNot Nothing Then
                    AddHandler _currentJogHandler.PropertyChanged, AddressOf HandleCurrentJogHandlerPropertyChanged
                    ' ManualJogControl is only replaced when the new handler is not Nothing.
                    ' Assigning Nothing leaves the previous control on screen.
                    Me.ManualJogControl = _currentJogHandler.Control
                End If

                ' JogManager is raised, not CurrentJogHandler, because callers see the handler
                ' only through the JogManager property.
                NotifyPropertyChanged("JogManager")
            End Set
        End Property

        Public ReadOnly Property JogManager As IJogManager Implements IJogManagerProvider.JogManager
            Get
                ' With no handler, each read returns a fresh EmptyJogManager, so two reads do not
                ' return the same instance.
                If CurrentJogHandler Is Nothing Then Return New EmptyJogManager()
                Return CurrentJogHandler.JogManager
            End Get
        End Property

        Public Sub GroupChildSelectedMouseDown(ByVal e As MouseButtonEventArgs)
            ' A press on an Ellipse is left unhandled so it keeps routing to the ellipse's own
            ' handling. Any other source is marked handled here.
            If TypeOf e.OriginalSource Is Ellipse Then Return

            e.Handled = True
        End Sub

        Public Sub MultiSelectButtonClick(ByVal element As FrameworkElementData, ByVal e As MouseButtonEventArgs)
            ' Only elements whose Tag holds a StagehandVM toggle selection. Any other Tag returns
            ' early and leaves the event unhandled.
            If element.Tag Is Nothing Then Return

            Dim stagehand As StagehandVM
            stagehand = TryCast(element.Tag, StagehandVM)
            If stagehand Is Nothing Then Return
            e.Handled = True
            ToggleVmSelection(stagehand)
        End Sub

        Public Sub GroupChildSelectedMouseUp(ByVal element As FrameworkElementData, ByVal e As MouseButtonEventArgs)
            If element.DataContext Is Nothing Then Return

            Dim motor As MotorVM
            motor = TryCast(element.DataContext, MotorVM)
            If motor Is Nothing Then Return

            ' Handled is set before the Ellipse check, so a release on an Ellipse is consumed but
            ' leaves the selection unchanged.
            e.Handled = True

            If TypeOf e.OriginalSource Is Ellipse Then
                Return
            End If

            ' Either Ctrl key toggles this motor in or out of a multi-selection. A plain click
            ' replaces the whole selection with this single motor.
            If CtrlKeyPressed() Then
                ToggleVmSelection(motor)
            Else
                SelectionManager.SelectedStagehand = motor
            End If
        End Sub

        Private Sub ToggleVmSelection(ByVal vm As Object)
            ' IsSelected is read through late binding on Object, so any object passed here must
            ' expose that member at run time.
            If vm.IsSelected Then
                SelectionManager.RemoveFromSelection(vm)
            Else
                SelectionManager.AddToSelection(vm)
            End If
        End Sub

        Private Function CtrlKeyPressed() As Boolean
            If Keyboard.IsKeyDown(Key.LeftCtrl) Then Return True
            If Keyboard.IsKeyDown(Key.RightCtrl) Then Return True
            Return False
        End Function

        ''' <summary>
        ''' Monitors changes in the JogManager and fires events to inform
        ''' other ViewModels when the JogManager changes.
        ''' </summary>
        Private Sub HandleCurrentJogHandlerPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
            If e.PropertyName = "JogManager" Then
                NotifyPropertyChanged("JogManager")
            End If
        End Sub

        ''' <summary>
        ''' Listens to changes in the Selected Stagehands collection so that we
        ''' can update the enable states for the jog controls, as well as update
        ''' the Quick Cue manager to reflect the newly selected stagehands.
        ''' </summary>
        Private Sub SelectedStagehandsChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
            ' The list is rebuilt from the whole current selection on every change, whatever kind
            ' of collection change occurred.
            Dim identityStagehandList As IdentityStagehandList = New IdentityStagehandList(StagehandVM.GetStagehands(Me.SelectionManager.SelectedStagehands), MotorGroupProvider)

            ' If the chain throws, the head of the chain (the empty selection handler) becomes
            ' current. The quick cue below is rebuilt either way.
            Try
                ' The chain starts at the head and receives the outgoing handler, and its result
                ' becomes the new current handler through the setter.
                CurrentJogHandler = _jogHandlerHead.HandleJog(Me, CurrentJogHandler, identityStagehandList)
            Catch ex As Exception
                CurrentJogHandler = _jogHandlerHead
            End Try
            ' The quick cue is rebuilt from the same list the jog chain saw, so both panels
            ' reflect one snapshot of the selection.
            CreateNewQuickCue(identityStagehandList)

        End Sub

        Private Sub CreateNewQuickCue(Optional ByVal stagehandsToBeMoved As IdentityStagehandList = Nothing)
            ' A running quick cue is ended before its manager is replaced.
            If QuickCueManager IsNot Nothing Then QuickCueManager.EndQuickCue()

            Dim selectedPlayback As Object = Nothing
            If QuickCueManager IsNot Nothing Then
                selectedPlayback = CType(QuickCueControl.DataContext, QuickCueViewModel).SelectedPlayback
            End If

            ' For a Nothing or empty list, the old manager's motor handlers are removed and the
            ' new manager gets no predecessor. Otherwise the old manager is passed to the new one.
            If stagehandsToBeMoved Is Nothing OrElse stagehandsToBeMoved.IsEmpty Then
                If QuickCueManager IsNot Nothing Then QuickCueManager.RemoveMotorHandlers()
                QuickCueManager = New QuickCueManager(stagehandsToBeMoved, Nothing)
            Else
                QuickCueManager = New QuickCueManager(stagehandsToBeMoved, QuickCueManager)
            End If

            ' Whether the new manager is enabled decides the control: a move-to-position control
            ' when it is, an invalid-quick-cue placeholder when it is not.
            If QuickCueManager.IsEnabled Then
                QuickCueControl = New MoveToPositionControl()
            Else
                QuickCueControl = New InvalidQuickCueControl()
            End If

            ' A new view model is created for every rebuild, so any state it held other than
            ' SelectedPlayback is lost.
            QuickCueControl.DataContext = New QuickCueViewModel(QuickCueManager, _playbackManager)
            If selectedPlayback IsNot Nothing Then
                CType(QuickCueControl.DataContext, QuickCueViewModel).SelectedPlayback = CType(selectedPlayback, Playback)
            End If
        End Sub

        Private Sub InitSelectionDependentProperties()
            MultiStagehandEditor = New SelectedStagehandsViewModel(SelectionManager)
            ClearSelectionCmd = New ClearStagehandSelectionCommand(SelectionManager)

            TagCommands.UpdateCommands(Me, SelectionManager)

            AddHandler _selectionManager.SelectedStagehands.CollectionChanged, AddressOf SelectedStagehandsChanged
        End Sub
        Private Sub InitTagManagerDependentProperties()
            TagCommands.UpdateCommands(Me, SelectionManager)
        End Sub

        ''' <summary>
        ''' The handlers are linked in this order: empty selection, ungrouped motors, groups,
        ''' partial groups, groups and motors, invalid, then locked partial group. Each handler gets
        ''' its own control instance, and the invalid and locked partial group handlers show
        ''' InvalidJogControl. Moving a handler changes which one sees a selection first.
        ''' </summary>
        Private Sub InitJogHandlerChain()
            _jogHandlerHead = New EmptyMotorsJogVM()
            _jogHandlerHead.Control = New ManualMotorJogControl()

            Dim ungroupedMotorsJogHandler As New UngroupedMotorsJogVM()
            ungroupedMotorsJogHandler.Control = New ManualMotorJogControl()

            Dim groupJogHandler As New GroupsJogVM()
            groupJogHandler.Control = New ManualMotorJogControl()

            Dim partialGroupsJogHandler As New PartialGroupsJogVM()
            partialGroupsJogHandler.Control = New ManualMotorJogControl()

            Dim groupsAndMotorsJogHandler As New GroupsAndMotorsJogVM()
            groupsAndMotorsJogHandler.Control = New ManualMotorJogControl()

            Dim lockedPartialGroupHandler As New LockedPartialGroupJogVM()
            lockedPartialGroupHandler.Control = New InvalidJogControl()

            Dim invalidMotorJogHandler As New InvalidJogVM()
            invalidMotorJogHandler.Control = New InvalidJogControl()

            _jogHandlerHead.NextResponder = ungroupedMotorsJogHandler
            ungroupedMotorsJogHandler.NextResponder = groupJogHandler
            groupJogHandler.NextResponder = partialGroupsJogHandler
            partialGroupsJogHandler.NextResponder = groupsAndMotorsJogHandler
            groupsAndMotorsJogHandler.NextResponder = invalidMotorJogHandler
            invalidMotorJogHandler.NextResponder = lockedPartialGroupHandler

            ' On first use _currentJogHandler is still Nothing, so no EndJog runs. The setter
            ' hooks the head and shows its control as ManualJogControl.
            CurrentJogHandler = _jogHandlerHead
        End Sub

    End Class
End Namespace
