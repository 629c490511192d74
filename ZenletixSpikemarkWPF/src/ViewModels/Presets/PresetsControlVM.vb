' Mirrors a PresetCollection as an observable list of PresetVM objects for a WPF control. The
' constructor subscribes to the collection's events and then builds one view model per existing
' preset. From then on, PresetAdded appends a VM, PresetRemoved drops the VM that claims the
' removed preset, and a Reset notification empties the list. Every PresetVM receives the same
' backing collection, stage provider, playback manager and stagehand filter, but gets its own
' newly created stage view.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.Models
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Windows.Controls

Namespace ViewModels.Presets

  Public Class PresetsControlVM
    Inherits BaseViewModel

    Private _control As Control
    Public Property Control As Control
      Get
        Return _control
      End Get
      Set(value As Control)
        ' Assigning the control also makes this view model its DataContext, so bindings in the
        ' control resolve against PresetVMs; reassigning the same instance does nothing.
        If value IsNot _control Then
          _control = value
          _control.DataContext = Me
          NotifyPropertyChanged("Control")
        End If
      End Set
    End Property

    Private _presetVms As ObservableCollection(Of PresetVM)
    Public ReadOnly Property PresetVMs As ObservableCollection(Of PresetVM)
      Get
        Return _presetVms
      End Get
    End Property
    Private _backingPresets As PresetCollection
    Private _stageViewProvider As IStageViewProvider
    Private _playbackManager As IPlaybackManager
    Private _filterableStagehands As FilterableStagehands

    Public Sub New(ByVal presets As PresetCollection, ByVal stageViewProvider As IStageViewProvider, ByVal pbManager As IPlaybackManager, ByVal filterableStagehands As FilterableStagehands)
      MyBase.New(False)
      _backingPresets = presets
      _playbackManager = pbManager
      _filterableStagehands = filterableStagehands
      ' Handlers are attached before PopulatePresetVMs runs, so presets added later are mirrored
      ' by OnPresetAdded rather than by the initial loop.
      AddHandler _backingPresets.CollectionChanged, AddressOf OnPresetCollectionChanged
      AddHandler _backingPresets.PresetAdded, AddressOf OnPresetAdded
      AddHandler _backingPresets.PresetRemoved, AddressOf OnPresetRemoved
      _stageViewProvider = stageViewProvider
      _presetVms = New ObservableCollection(Of PresetVM)
      PopulatePresetVMs()
    End Sub

    Private Sub PopulatePresetVMs()
      If _backingPresets IsNot Nothing Then
        For Each preset In _backingPresets
          ' A separate stage view is created for each preset, so two PresetVMs never share a view.
          Dim newPresetVm = New PresetVM(preset, _backingPresets, _stageViewProvider.CreateNewStageView(""), _stageViewProvider.StageProvider, _playbackManager, _filterableStagehands)
          _presetVms.Add(newPresetVm)
        Next
      End If
    End Sub

    Private Sub OnPresetAdded(ByVal p As Preset)
      Dim newPresetVm = New PresetVM(p, _backingPresets, _stageViewProvider.CreateNewStageView(""), _stageViewProvider.StageProvider, _playbackManager, _filterableStagehands)
      _presetVms.Add(newPresetVm)
    End Sub

    Private Sub OnPresetRemoved(ByVal p As Preset)
      ' Matching is delegated to PresetVM.IsMyPreset; if no VM claims the preset, the list is left
      ' unchanged.
      Dim presetVmToRemove = _presetVms.FirstOrDefault(Function(x) x.IsMyPreset(p))
      If presetVmToRemove IsNot Nothing Then
        _presetVms.Remove(presetVmToRemove)
      End If
    End Sub

    Private Sub OnPresetCollectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
      Select Case e.Action
        ' Only Reset is acted on here; additions and removals reach the VM list through the
        ' PresetAdded and PresetRemoved handlers instead.
        Case NotifyCollectionChangedAction.Reset
          _presetVms.Clear()
      End Select
    End Sub

  End Class

End Namespace
