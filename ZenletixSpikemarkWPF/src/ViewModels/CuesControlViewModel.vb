' Backs the cues control by holding the stagehand list, filterable cue list, stagehand selection
' manager, command groups and authorization provider. The cue and stagehand list views read these
' through IStagehandListViewModelSource and ICuesListViewModelSource. Most collaborators are
' passed to the constructor and assigned through properties that raise PropertyChanged. Playback
' drives the highlighted cue: whenever the playback manager reports a new non-null CurrentCue, the
' matching cue from the filtered list becomes CurrentCueVm. Cue edits go through an
' EditCueBehavior by default, and the constructor creates a FlyOver with a ListBoxFlyOverHelper
' around it for the editor.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports Zenletix.SpikemarkCore.Triggers
Imports Zenletix.SpikemarkWPF.Commands.CueCommands
Imports Zenletix.SpikemarkWPF.Commands.SpikeCommands
Imports Zenletix.SpikemarkWPF.Models
Imports ZENLETIX.DataStructures
Imports Zenletix.SpikemarkWPF.Commands.StagehandCommands
Imports Zenletix.SpikemarkWPF.Commands.GroupChildrenCommands
Imports Zenletix.SpikemarkWPF.Commands.StagehandCreationCommands
Imports Zenletix.SpikemarkWPF.Commands

Namespace ViewModels
Public Class CuesControlViewModel
  Inherits BaseViewModel
  Implements IStagehandListViewModelSource
  Implements ICuesListViewModelSource

  Private Const BOUNDS_PADDING As Double = 5
  Private ReadOnly _cueSelectionManager As CueSelectionManager
  ''' <summary>
  ''' Set once in the constructor, and its PropertyChanged event is what moves CurrentCueVm during
  ''' playback.
  ''' </summary>
  Private ReadOnly _playbackManager As PlaybackManager
  Private _currentCueVm As CueVM
  ''' <summary>
  ''' The highlighted cue, which follows playback. The setter ignores the same instance, so no
  ''' redundant PropertyChanged is raised. It also ignores Nothing, so once a cue is set it can be
  ''' replaced but never cleared through this property.
  ''' </summary>
  Public Property CurrentCueVm As CueVM
    Get
      Return _currentCueVm
    End Get
    Set(value As CueVM)
      If value Is _currentCueVm Then
        Return
      End If
      If value Is Nothing Then
        Return
      End If
      _currentCueVm = value
      NotifyPropertyChanged("CurrentCueVm")
    End Set
  End Property

  ''' <summary>
  ''' EditorFlyOver and ListBoxEditorFlyOver are auto-properties that raise no PropertyChanged. The
  ''' helper wraps the FlyOver instance created in the constructor, so replacing EditorFlyOver later
  ''' leaves the helper on the old one.
  ''' </summary>
  Public Property EditorFlyOver As FlyOver

  Public Property ListBoxEditorFlyOver As ListBoxFlyOverHelper

  Public Property EditCueBehavior As IEditCueBehavior

  ''' <summary>
  ''' Each of the collection and command properties from here down raises PropertyChanged on every
  ''' set. StagehandCreationCommands, ClearSelectionCmd and AuthProvider are the exceptions: they
  ''' skip the event when the same reference is assigned again.
  ''' </summary>
  Public Property StagehandSource As UniqueObservableList(Of StagehandVM) Implements IStagehandListViewModelSource.StagehandSource
    Get
      Return _stagehandSource
    End Get
    Set(value As UniqueObservableList(Of StagehandVM))
      _stagehandSource = value
      NotifyPropertyChanged("StagehandSource")
    End Set
  End Property
  Public Property CueSource As FilterableCues Implements ICuesListViewModelSource.CueSource
    Get
      Return _cuesSource
    End Get
    Set(value As FilterableCues)
      _cuesSource = value
      NotifyPropertyChanged("CueSource")
    End Set
  End Property

  Public Property StagehandSelectionManager As IStagehandSelectionManager Implements IStagehandListViewModelSource.StagehandSelectionManager
    Get
      Return _stagehandSelectionManager
    End Get
    Set(value As IStagehandSelectionManager)
      _stagehandSelectionManager = value
      NotifyPropertyChanged("StagehandSelectionManager")
    End Set
  End Property

  Public Property BrararenCommands As BrararenCommands Implements IStagehandListViewModelSource.BrararenCommands
    Get
      Return _brararenCommands
    End Get
    Set(value As BrararenCommands)
      _brararenCommands = value
      NotifyPropertyChanged("BrararenCommands")
    End Set
  End Property

  Public Property StagehandCreationCommands As StagehandCreationCommands
    Get
      Return _stagehandCreationCommands
    End Get
    Set(value As StagehandCreationCommands)
      If value Is _stagehandCreationCommands Then
        Return
      End If
      _stagehandCreationCommands = value
      NotifyPropertyChanged("StagehandCreationCommands")
    End Set
  End Property

  Public Property CueCommands As CueCommands Implements ICuesListViewModelSource.CueCommands
    Get
      Return _cueCommands
    End Get
    Set(value As CueCommands)
      _cueCommands = value
      NotifyPropertyChanged("CueCommands")
    End Set
  End Property

  Public Property StagehandCommands As StagehandCommands
    Get
      Return _stagehandCommands
    End Get
    Set(value As StagehandCommands)
      _stagehandCommands = value
      NotifyPropertyChanged("StagehandCommands")
    End Set
  End Property

  Public Property ClearSelectionCmd As ClearStagehandSelectionCommand
    Get
      Return _clearSelectedCmd
    End Get
    Set(value As ClearStagehandSelectionCommand)
      If value Is _clearSelectedCmd Then
        Return
      End If
      _clearSelectedCmd = value
      NotifyPropertyChanged("ClearSelectionCmd")
    End Set
  End Property

  Public Property SpikeCommands As SpikeCommands
    Get
      Return _spikeCommands
    End Get
    Set(value As SpikeCommands)
      _spikeCommands = value
      NotifyPropertyChanged("SpikeCommands")
    End Set
  End Property

  Public Property GroupChildCommands As GroupChildrenCommands
    Get
      Return _groupChildCommands
    End Get
    Set(value As GroupChildrenCommands)
      _groupChildCommands = value
      NotifyPropertyChanged("GroupChildCommands")
    End Set
  End Property

  Public Property AuthProvider As IAuthorizationProvider Implements ICuesListViewModelSource.AuthProvider
    Get
      Return _authProvider
    End Get
    Set(value As IAuthorizationProvider)
      If _authProvider Is value Then
        Return
      End If
      _authProvider = value
      NotifyPropertyChanged("AuthProvider")
    End Set
  End Property

  ''' <summary>
  ''' These are the backing fields for the properties above; assigning them directly bypasses
  ''' PropertyChanged.
  ''' </summary>
  Private _stagehandSource As UniqueObservableList(Of StagehandVM)
  Private _cuesSource As FilterableCues
  Private _stagehandSelectionManager As IStagehandSelectionManager
  Private _brararenCommands As BrararenCommands
  Private _stagehandCreationCommands As StagehandCreationCommands
  Private _cueCommands As CueCommands
  Private _stagehandCommands As StagehandCommands
  Private _clearSelectedCmd As ClearStagehandSelectionCommand
  Private _spikeCommands As SpikeCommands
  Private _groupChildCommands As GroupChildrenCommands
  Private _authProvider As IAuthorizationProvider

  ''' <summary>
  ''' Each collaborator except the cue selection and playback managers goes through its property
  ''' setter, so each raises PropertyChanged during construction.
  ''' </summary>
  Public Sub New(
                    stagehandSource As UniqueObservableList(Of StagehandVM),
                    cueSource As FilterableCues,
                    selectionManager As IStagehandSelectionManager,
                    cueCommands As CueCommands,
                    stagehandCommands As StagehandCommands,
                    commands As BrararenCommands,
                    spikeCommands As SpikeCommands,
                    groupChildCommands As GroupChildrenCommands,
                    stagehandCreationCommands As StagehandCreationCommands,
                    authProvider As IAuthorizationProvider,
                    cueSelectionManager As CueSelectionManager,
                    pbManager As PlaybackManager
                )
    Me.StagehandSource = stagehandSource
    Me.CueSource = cueSource
    StagehandSelectionManager = selectionManager
    BrararenCommands = commands
    Me.CueCommands = cueCommands
    Me.StagehandCommands = stagehandCommands
    EditCueBehavior = New EditCueBehavior()
    ' This must follow the StagehandSelectionManager assignment above, because the command is
    ' built from that property; moved earlier, it would receive Nothing.
    ClearSelectionCmd = New ClearStagehandSelectionCommand(StagehandSelectionManager)
    Me.SpikeCommands = spikeCommands
    Me.GroupChildCommands = groupChildCommands
    Me.StagehandCreationCommands = stagehandCreationCommands
    Me.AuthProvider = authProvider
    _cueSelectionManager = cueSelectionManager
    EditorFlyOver = New FlyOver()
    ' Requires EditorFlyOver to exist first, since the helper is created around that instance.
    ListBoxEditorFlyOver = New ListBoxFlyOverHelper(EditorFlyOver)
    _playbackManager = pbManager
    ' Subscribed last, after CueSource is set, because the handler looks cues up in
    ' CueSource.Filtered.
    AddHandler _playbackManager.PropertyChanged, AddressOf HandlePlaybackManagerPropertyChanged
  End Sub

  ''' <summary>
  ''' Maps the playback manager's current cue onto a view model: the first cue in the filtered list
  ''' whose CueNumber matches through Doubles.AreEqual with 0.001. If the playing cue is Nothing, or
  ''' no visible cue matches because the filter hides it, nothing is assigned or the CurrentCueVm
  ''' setter drops the Nothing, so the previous highlight stays. Other property names are ignored.
  ''' </summary>
  Private Sub HandlePlaybackManagerPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
    If e.PropertyName = "CurrentCue" AndAlso _playbackManager.CurrentCue IsNot Nothing Then
      CurrentCueVm = CueSource.Filtered.FirstOrDefault(Function(c) Doubles.AreEqual(c.CueNumber, _playbackManager.CurrentCue.CueNumber, 0.001))
    End If
  End Sub
End Class
End Namespace
