Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace Models
''' <summary>
''' Turns Cue models into CueVM view models through the IViewModelFactory contract, so callers get
''' view models without supplying their dependencies. The four dependencies are captured once in the
''' constructor and reused for every view model built.
''' </summary>
Public Class CueViewModelFactory
    Implements IViewModelFactory(Of Cue, CueVM)


    ''' <summary>
    ''' Stores the references only and checks none of them for Nothing.
    ''' </summary>
    Public Sub New(ByVal playbackManager As IPlaybackManager, ByVal stagehandSource As IList(Of StagehandVM), ByVal cueSource As CueCollection, ByVal presets As PresetCollection)
        _stagehandSource = stagehandSource
        _playbackManager = playbackManager
        _cueSource = cueSource
        _presets = presets
    End Sub


    Private ReadOnly _playbackManager As IPlaybackManager
    ''' <summary>
    ''' The list reference is kept, not copied, so later changes the caller makes to it show through
    ''' this field.
    ''' </summary>
    Private ReadOnly _stagehandSource As IList(Of StagehandVM)
    Private ReadOnly _cueSource As CueCollection
    Private ReadOnly _presets As PresetCollection

    ''' <summary>
    ''' params is ignored. Every CueVM built shares the playback manager, stagehand list, cue
    ''' collection and presets given to the constructor.
    ''' </summary>
    Public Function Build(ByVal cue As Cue, ParamArray params() As Object) As CueVM Implements IViewModelFactory(Of Cue, CueVM).Build
        ' Arguments follow the CueVM constructor's order: the cue first, then the four stored
        ' dependencies.
        Return New CueVM(cue, _playbackManager, _stagehandSource, _cueSource, _presets)
    End Function

    Public Sub UpdateAll(cues As IList(Of CueVM)) Implements IViewModelFactory(Of Cue, CueVM).UpdateAll
        For Each c In cues.ToList
        Next
    End Sub

    Public Property AuthProvider As SpikemarkCore.IAuthorizationProvider

End Class
End Namespace
