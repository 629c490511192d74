Imports System.ComponentModel
Imports ZENLETIX.DataStructures
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore.Persistence
Imports Zenletix.SpikemarkCore.Persistence.V2.Models

''' <summary>
''' The show: its stagehands, cues, presets, playbacks, stage and the show control devices. The
''' first show made is Show.Instance; a loaded file is cleared into and refilled in that instance.
''' </summary>
Public Class Show
    Inherits BaseComponent
    Implements IStagehandManager, ICueManager, IStageProvider, IPlaybackProvider, IFxProvider, IPresetProvider,
        IStagehandProvider, ICueLinkProvider, Persistence.V2.Models.CueLinks.ICueLinkProvider, IAuthorizationProvider

    ''' <summary>
    ''' Starting value of SpikemarkIPAddr, and so the address a Showstopper made by NewShowstopper
    ''' listens on unless the address is changed first.
    ''' </summary>
    Public Const DEFAULT_SPIKEMARK_IP_ADDRESS As String = "127.0.0.1"

#Region "Events"
    ''' <summary>
    ''' Raised once a show file has been read, with the file's version.
    ''' </summary>
    Public Event ShowLoadedFromFile(sender As Show, version As Disk.SaveVersion)
#End Region

#Region "Instance"
    ''' <summary>
    ''' Set either by the constructor for the first Show made or lazily by Instance. Later Show
    ''' objects made with New never replace it.
    ''' </summary>
    Private Shared _instance As Show

    Public Shared ReadOnly Property Instance As Show
        Get
            ' When no show exists yet, the constructor runs and stores itself in _instance before
            ' this assignment. Both writes therefore hold the same object.
            If _instance Is Nothing Then _instance = New Show()
            Return _instance
        End Get
    End Property
#End Region

#Region "Fields"
    ''' <summary>
    ''' These collections and managers are ReadOnly and live as long as the show. ClearShow empties
    ''' them in place rather than replacing them, so the handlers wired in the constructor and the
    ''' references held by the managers stay valid.
    ''' </summary>
    Private ReadOnly _stagehands As StagehandCollection
    Private ReadOnly _cues As CueCollection
    Private ReadOnly _oldCues As OldCueCollection
    Private ReadOnly _links As CueLinkCollection
    Private ReadOnly _oldLinks As Persistence.V2.Models.CueLinks.CueLinkCollection
    Private ReadOnly _presets As PresetCollection
    Private ReadOnly _oldPresets As OldPresetCollection
    Private ReadOnly _playbackManager As PlaybackManager
    Private ReadOnly _cueSelectionManager As CueSelectionManager
    Private ReadOnly _showstopperNet As ShowstopperNet.ShowstopperNet
    Private ReadOnly _oscTrigger As InputTriggers.OSCInputTrigger
    Private _stage As Stage
    ''' <summary>
    ''' Stays Nothing until NewShowstopper or ChangeShowstopper is called. Code reading Showstopper
    ''' must allow for that.
    ''' </summary>
    Private _showstopper As Showstopper
    Private _oscController As OpenSoundControl.OSCController
    Private _psnController As PosiStageNet.PSNController
    Private _udpController As UDPShowControl.UDPShowControlController
    Private _watchoutController As UDPShowControl.WatchoutController
    Private _selectedStagehand As Stagehand
    ''' <summary>
    ''' An empty name stands for a show with no file yet. ClearShow returns it here.
    ''' </summary>
    Private _fileName As String = ""
    Private _isDirty As Boolean = False
    Private _isDirtyLog As Boolean = False
    Private _runOnlyMode As Boolean = False
    Private _isAutoReconnectEnabled As Boolean = True
    Private _spikemarkIPAddr As String = DEFAULT_SPIKEMARK_IP_ADDRESS
#End Region

#Region "Construction"
    Public Sub New()
        ' The first show made is the instance, so parts built here that ask for Show.Instance get
        ' this show rather than making another.
        If _instance Is Nothing Then _instance = Me
        ' The collections are built before the managers and controllers below, because each of
        ' those receives them as constructor arguments.
        _stage = New Stage
        _stagehands = New StagehandCollection
        _cues = New CueCollection
        _oldCues = New OldCueCollection(Me)
        _links = New CueLinkCollection
        _oldLinks = New Persistence.V2.Models.CueLinks.CueLinkCollection
        _presets = New PresetCollection
        _oldPresets = New OldPresetCollection
        ' The playback manager works on the same CueCollection the show exposes, so cues added to
        ' Cues are the ones it plays.
        _playbackManager = New PlaybackManager(_cues, Nothing)
        _cueSelectionManager = New CueSelectionManager(_cues, _stagehands, Me, _playbackManager)
        ' Forwards only the CurrentCue change, so bindings on Show.CurrentCue refresh when the
        ' selection manager moves to another cue.
        AddHandler _cueSelectionManager.PropertyChanged, Sub(sender, e) If e.PropertyName = "CurrentCue" Then NotifyPropertyChanged("CurrentCue")
        _showstopperNet = New ShowstopperNet.ShowstopperNet(_cueSelectionManager, _playbackManager)
        _oscTrigger = New InputTriggers.OSCInputTrigger(Me, Me, _playbackManager)
        ' All four controllers share the one _stagehands collection. Their connection endpoints
        ' are fixed here and do not follow SpikemarkIPAddr.
        _oscController = New OpenSoundControl.OSCController(_stagehands, New OpenSoundControl.OSCConnection())
        _psnController = New PosiStageNet.PSNController(_stagehands, New PosiStageNet.PSNConnection("236.10.10.10", 56565))
        _udpController = New UDPShowControl.UDPShowControlController(_stagehands, New UDPShowControl.UDPShowControlConnection("127.0.0.1", 7878))
        _watchoutController = New UDPShowControl.WatchoutController(_stagehands, New UDPShowControl.WatchoutConnection(3040))

        ' Only cues, presets and the stage push IsDirty notices. Playbacks and stagehands are
        ' checked only when the IsDirty getter is read.
        AddHandler _cues.IsDirtyChanged, AddressOf HandlePartIsDirtyChanged
        AddHandler _presets.IsDirtyChanged, AddressOf HandlePartIsDirtyChanged
        AddHandler _stage.IsDirtyChanged, AddressOf HandlePartIsDirtyChanged
    End Sub
#End Region

#Region "Show parts"
    Public ReadOnly Property Stagehands As StagehandCollection Implements IStagehandManager.Stagehands
        Get
            Return _stagehands
        End Get
    End Property

    Public ReadOnly Property Cues As CueCollection Implements ICueManager.Cues
        Get
            Return _cues
        End Get
    End Property

    ''' <summary>
    ''' Cues of an older show file, held while it is converted.
    ''' </summary>
    Public ReadOnly Property OldCues As OldCueCollection
        Get
            Return _oldCues
        End Get
    End Property

    Public ReadOnly Property Links As CueLinkCollection Implements ICueLinkProvider.Links
        Get
            Return _links
        End Get
    End Property

    ''' <summary>
    ''' Private, so the V2 link collection is reachable only through the V2 ICueLinkProvider
    ''' interface. The public Links property serves the current interface.
    ''' </summary>
    Private ReadOnly Property OldLinks As Persistence.V2.Models.CueLinks.CueLinkCollection Implements Persistence.V2.Models.CueLinks.ICueLinkProvider.Links
        Get
            Return _oldLinks
        End Get
    End Property

    Public ReadOnly Property Presets As PresetCollection Implements IPresetProvider.Presets
        Get
            Return _presets
        End Get
    End Property

    ''' <summary>
    ''' Presets of an older show file, held while it is converted.
    ''' </summary>
    Public ReadOnly Property OldPresets As OldPresetCollection
        Get
            Return _oldPresets
        End Get
    End Property

    Public ReadOnly Property PlaybackManager As PlaybackManager
        Get
            Return _playbackManager
        End Get
    End Property

    ''' <summary>
    ''' Returns the manager's live set rather than a copy.
    ''' </summary>
    Public ReadOnly Property Playbacks As ObservableSet(Of Playback) Implements IPlaybackProvider.Playbacks
        Get
            Return _playbackManager.Playbacks
        End Get
    End Property

    Public ReadOnly Property CueSelectionManager As CueSelectionManager
        Get
            Return _cueSelectionManager
        End Get
    End Property

    ''' <summary>
    ''' No backing field. The change notice comes from the handler wired in the constructor.
    ''' </summary>
    Public ReadOnly Property CurrentCue As Cue
        Get
            Return _cueSelectionManager.CurrentCue
        End Get
    End Property

    Public Property SelectedStagehand As Stagehand
        Get
            Return _selectedStagehand
        End Get
        Set(value As Stagehand)
            ' Reference comparison, so assigning the stagehand that is already selected raises no
            ' notice.
            If value IsNot _selectedStagehand Then
                _selectedStagehand = value
                NotifyPropertyChanged("SelectedStagehand")
            End If
        End Set
    End Property

    Public Property Stage As Stage Implements IStageProvider.Stage
        Get
            Return _stage
        End Get
        Set(value As Stage)
            If value IsNot _stage Then
                ' The dirty handler moves from the old stage to the new one, so notices come only
                ' from the stage the show currently holds.
                If _stage IsNot Nothing Then RemoveHandler _stage.IsDirtyChanged, AddressOf HandlePartIsDirtyChanged
                _stage = value
                If _stage IsNot Nothing Then AddHandler _stage.IsDirtyChanged, AddressOf HandlePartIsDirtyChanged
                NotifyPropertyChanged("Stage")
            End If
        End Set
    End Property

    Public ReadOnly Property OSCTrigger As InputTriggers.OSCInputTrigger
        Get
            Return _oscTrigger
        End Get
    End Property
#End Region

#Region "Show control devices"
    Public ReadOnly Property ShowstopperNet As ShowstopperNet.ShowstopperNet
        Get
            Return _showstopperNet
        End Get
    End Property

    ''' <summary>
    ''' The e-stop monitor. It listens on SpikemarkIPAddr, so it is made by NewShowstopper once
    ''' the show exists.
    ''' </summary>
    Public ReadOnly Property Showstopper As Showstopper
        Get
            Return _showstopper
        End Get
    End Property

    ''' <summary>
    ''' The Showstopper constructor reads Show.Instance.SpikemarkIPAddr and starts listening at
    ''' once. Set the address before calling this.
    ''' </summary>
    Public Sub NewShowstopper()
        ChangeShowstopper(New Showstopper)
    End Sub

    Public Sub ChangeShowstopper(newShowstopper As Showstopper)
        ' Passing the current object does nothing. Otherwise the old monitor's connection is ended
        ' before the swap. Passing Nothing just ends the old one and leaves none.
        If newShowstopper Is _showstopper Then Return
        If _showstopper IsNot Nothing Then _showstopper.TerminateConnection()
        _showstopper = newShowstopper
        NotifyPropertyChanged("Showstopper")
    End Sub

    Public ReadOnly Property OSCController As OpenSoundControl.OSCController
        Get
            Return _oscController
        End Get
    End Property

    Public ReadOnly Property PSNController As PosiStageNet.PSNController
        Get
            Return _psnController
        End Get
    End Property

    Public ReadOnly Property UDPController As UDPShowControl.UDPShowControlController
        Get
            Return _udpController
        End Get
    End Property

    Public ReadOnly Property WatchoutController As UDPShowControl.WatchoutController
        Get
            Return _watchoutController
        End Get
    End Property

    ''' <summary>
    ''' The local address the show listens on for show control traffic.
    ''' </summary>
    Public Property SpikemarkIPAddr As String
        Get
            Return _spikemarkIPAddr
        End Get
        Set(value As String)
            ' Only stores and announces the new address. An existing Showstopper keeps listening
            ' where it was until its own ChangeIPAddress is called.
            If value <> _spikemarkIPAddr Then
                _spikemarkIPAddr = value
                NotifyPropertyChanged("SpikemarkIPAddr")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Cleared while the stagehands switch between simulated and live connections.
    ''' </summary>
    Public Property IsAutoReconnectEnabled As Boolean
        Get
            Return _isAutoReconnectEnabled
        End Get
        Set(value As Boolean)
            If value <> _isAutoReconnectEnabled Then
                _isAutoReconnectEnabled = value
                NotifyPropertyChanged("IsAutoReconnectEnabled")
            End If
        End Set
    End Property
#End Region

#Region "Show state"
    Public Property RunOnlyMode As Boolean Implements IAuthorizationProvider.RunOnlyMode
        Get
            Return _runOnlyMode
        End Get
        Set(value As Boolean)
            ' IsNotRunOnlyMode is derived from this flag, so both names are announced on each
            ' change.
            If value <> _runOnlyMode Then
                _runOnlyMode = value
                NotifyPropertyChanged("RunOnlyMode")
                NotifyPropertyChanged("IsNotRunOnlyMode")
            End If
        End Set
    End Property

    Public ReadOnly Property IsNotRunOnlyMode As Boolean Implements IAuthorizationProvider.IsNotRunOnlyMode
        Get
            Return Not _runOnlyMode
        End Get
    End Property

    Public Property FileName As String
        Get
            Return _fileName
        End Get
        Set(value As String)
            ' VB string comparison treats Nothing as equal to "". Assigning Nothing to an empty
            ' name therefore raises no notice.
            If value <> _fileName Then
                _fileName = value
                NotifyPropertyChanged("FileName")
            End If
        End Set
    End Property

    ''' <summary>
    ''' True when the show or any of its cues, presets, playbacks, stagehands or stage is unsaved.
    ''' </summary>
    Public Property IsDirty As Boolean
        Get
            ' Checks run from cheapest to dearest and stop at the first hit. Example: with every
            ' flag clean except one stagehand, the loop at the end returns True.
            If _isDirty Then Return True
            If _cues.IsDirty OrElse _presets.IsDirty OrElse _stage.IsDirty Then Return True
            If _playbackManager.Playbacks.Any(Function(pb) pb.IsDirty) Then Return True
            For Each hand As Stagehand In _stagehands
                If hand.IsDirty Then Return True
            Next
            Return False
        End Get
        Set(value As Boolean)
            ' The setter touches only the show's own flag. Setting False does not clean the parts,
            ' so IsDirty may still read True; ResetDirtyStatus clears everything.
            If value <> _isDirty Then
                _isDirty = value
                NotifyPropertyChanged("IsDirty")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set when logged data (drive stats, amps) wants saving.
    ''' </summary>
    Public Property IsDirtyLog As Boolean
        Get
            Return _isDirtyLog
        End Get
        Set(value As Boolean)
            If value <> _isDirtyLog Then
                _isDirtyLog = value
                NotifyPropertyChanged("IsDirtyLog")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Marks the show and all its parts as saved.
    ''' </summary>
    Public Sub ResetDirtyStatus()
        ' Each part is cleaned first and the show's own flag last. One IsDirty notice is raised at
        ' the end, even when nothing was dirty.
        _cues.IsDirty = False
        _presets.IsDirty = False
        _stage.IsDirty = False
        For Each pb In _playbackManager.Playbacks
            pb.IsDirty = False
        Next
        For Each hand As Stagehand In _stagehands
            hand.IsDirty = False
        Next
        _isDirty = False
        NotifyPropertyChanged("IsDirty")
    End Sub

    ''' <summary>
    ''' The sender is ignored. Listeners re-read IsDirty, which recomputes the state from every
    ''' part.
    ''' </summary>
    Private Sub HandlePartIsDirtyChanged(sender As IPersistable)
        NotifyPropertyChanged("IsDirty")
    End Sub
#End Region

#Region "Clearing and loading"
    ''' <summary>
    ''' Empties the show: cues, links, presets, playbacks and stagehands go, and the stage and
    ''' file name return to their defaults.
    ''' </summary>
    Public Sub ClearShow()
        ActivityLog.LogInfo(Me, "Clearing show")
        ' Playback is stopped before the selection, playbacks and cues it may be using are
        ' cleared.
        _playbackManager.SoftStop()
        _cueSelectionManager.ClearCueManger()
        _playbackManager.Clear()
        ' Links are cleared before the cues they connect.
        _links.Clear()
        _oldLinks.Clear()
        _cues.Clear()
        _oldCues.Clear()
        _presets.Clear()
        _oldPresets.Clear()
        SelectedStagehand = Nothing
        ' Each connected stagehand is disconnected before the collection is emptied, since no
        ' reference to it remains afterwards.
        For Each hand As Stagehand In _stagehands
            If hand.Connection IsNot Nothing Then hand.Connection.Disconnect()
        Next
        _stagehands.Clear()
        ' Goes through the Stage setter, so the dirty handler moves onto the fresh stage.
        Stage = New Stage
        FileName = ""
        RunOnlyMode = False
        IsDirtyLog = False
        ' Runs last, because the setters above may have changed state and raised notices. The
        ' cleared show then reads as saved.
        ResetDirtyStatus()
    End Sub

    ''' <summary>
    ''' Finishes a new or opened show: state triggers find the goables they watch.
    ''' </summary>
    Public Sub OnShowLoad()
        ' The cues are copied to a list before looping. Relinking runs only after all cues exist,
        ' so each trigger can find the goable it watches.
        For Each cue In _cues.ToList()
            For Each trigger In cue.GetChildrenOfType(Of Triggers.StateTrigger)()
                trigger.RelinkWatchGoable()
            Next
        Next
    End Sub

    ''' <summary>
    ''' VB lets only the declaring class raise an event, so loaders call this after reading a file.
    ''' </summary>
    Public Sub RaiseShowLoadedFromFileEvent(version As Disk.SaveVersion)
        RaiseEvent ShowLoadedFromFile(Me, version)
    End Sub
#End Region

#Region "Providers"
    ''' <summary>
    ''' Every movement, in every cue, that drives the stagehand.
    ''' </summary>
    Public Function GetMovesForStagehand(stagehand As Stagehand) As List(Of Movements.Movement) Implements ICueManager.GetMovesForStagehand
        ' Flattens the movements of all cues, then keeps those whose Stagehand is this exact
        ' object. Example: a hand moved twice in cue 1 and once in cue 3 yields three movements.
        Return _cues.SelectMany(Function(cue) cue.GetChildrenOfType(Of Movements.Movement)()) _
                    .Where(Function(move) move.Stagehand Is stagehand).ToList()
    End Function

    ''' <summary>
    ''' excludeFx is compared by reference. Nothing excludes no Fx.
    ''' </summary>
    Public Function GetFxs(Optional excludeFx As Stagehand = Nothing) As List(Of Fx) Implements IFxProvider.GetFxs
        Dim fxs As New List(Of Fx)
        For Each hand As Stagehand In _stagehands
            Dim fx As Fx = TryCast(hand, Fx)
            If fx IsNot Nothing AndAlso fx IsNot excludeFx Then fxs.Add(fx)
        Next
        Return fxs
    End Function

    ''' <summary>
    ''' Returns a new list, so adding to or removing from it leaves the show's collection untouched.
    ''' </summary>
    Public Function GetStagehands() As List(Of Stagehand) Implements IStagehandProvider.GetStagehands
        Dim hands As New List(Of Stagehand)
        For Each hand As Stagehand In _stagehands
            hands.Add(hand)
        Next
        Return hands
    End Function
#End Region

    ''' <summary>
    ''' Returns a fixed text and gives no details about the loaded show.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "Show"
    End Function

End Class
