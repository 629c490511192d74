' Keeps two lists of cue view models in step with a raw cue collection: the unfiltered list holds
' one view model per raw cue, built through the injected factory, and the filtered list is fed
' from it. Swapping the raw collection through RawUnfilteredCues tears down the old view models
' and event handler before it builds new ones. After that, add, remove and reset events from the
' raw collection update both lists. Adds and UseAndFilter changes also rerun FilterBy.
Imports System.Collections.Specialized
Imports ZENLETIX.DataStructures
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels
Imports System.Collections.ObjectModel
Namespace Models
Partial Public Class FilterableCues
    Inherits BaseViewModel
    Implements IFilterable(Of CueVM)
    Implements IViewModelBuilder(Of Cue, CueVM)


    Private _activeTags As IEnumerable(Of Tag(Of Cue))
    Private _activeFilters As IEnumerable(Of Filter(Of CueVM))
    Private _activeSearchText As String = ""
    Private Property CueViewModelBuilder As IViewModelFactory(Of Cue, CueVM) Implements IViewModelBuilder(Of Cue, CueVM).ViewModelBuilder

    Private _rawUnfilteredCues As New CueCollection
    Private ReadOnly _filteredCues As New ZENLETIX.DataStructures.UniqueObservableList(Of CueVM)
    Private ReadOnly _unfilteredCues As New ZENLETIX.DataStructures.UniqueObservableList(Of CueVM)


    Private Property RawUnfilteredCues As IList(Of Cue)
        Get
            Return _rawUnfilteredCues
        End Get
        Set(ByVal value As IList(Of Cue))
            ' Assigning the same collection again does nothing, so the view models aren't rebuilt
            ' and the handler isn't attached twice.
            If value IsNot _rawUnfilteredCues Then
                If _rawUnfilteredCues IsNot Nothing Then
                    RemoveHandler _rawUnfilteredCues.CollectionChanged, AddressOf HandleRawUnfilteredCuesCollectionChanged
                    ' Loops over a snapshot because RemoveRawCueVM removes items from
                    ' _unfilteredCues during the loop.
                    For Each vm As CueVM In _unfilteredCues.ToList
                        RemoveRawCueVM(vm.BackingCue)
                    Next
                    _unfilteredCues.Clear()
                End If
                _rawUnfilteredCues = value

                For Each rawCue As Cue In _rawUnfilteredCues
                    AddRawCueVM(rawCue)
                Next

                ' The handler is attached only after the initial view models are built, and the
                ' old collection's events no longer reach this object.
                AddHandler _rawUnfilteredCues.CollectionChanged, AddressOf HandleRawUnfilteredCuesCollectionChanged

                NotifyPropertyChanged("RawUnfilteredCues")
                NotifyPropertyChanged("UnfilteredCues")
                NotifyPropertyChanged("FilteredCues")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The builder is set before the cues, because RawUnfilteredCues builds a view model for each
    ''' cue through it.
    ''' </summary>
    Public Sub New(cues As CueCollection, viewModelBuilder As IViewModelFactory(Of Cue, CueVM))
        MyBase.New(False)
        CueViewModelBuilder = viewModelBuilder
        RawUnfilteredCues = cues
        ' Fills Filtered from the freshly built view models, while the active tags and filters are
        ' still Nothing.
        FilterBy(_activeTags, _activeFilters, _activeSearchText)
    End Sub

    Public ReadOnly Property Filtered As UniqueObservableList(Of CueVM)
        Get
            Return _filteredCues
        End Get
    End Property

    Public ReadOnly Property Unfiltered As IList(Of CueVM)
        Get
            Return _unfilteredCues
        End Get
    End Property
    Public Sub FilterBy(tags As IEnumerable(Of Tag(Of CueVM)), filters As IEnumerable(Of Filter(Of CueVM)), Optional searchText As String = "") Implements IFilterable(Of CueVM).FilterBy
        ' Copies every unfiltered view model into the filtered list, whatever tags, filters or
        ' search text are passed in.
        For Each vm In Unfiltered.ToList
            _filteredCues.Add(vm)
        Next
    End Sub

    Private Sub HandleRawUnfilteredCuesCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        If e.Action = NotifyCollectionChangedAction.Add Then
            For Each rawCue As Object In e.NewItems
                AddRawCueVM(DirectCast(rawCue, Cue))
            Next
            ' Only the Add case reruns FilterBy, while Remove and Reset edit both lists directly.
            FilterBy(_activeTags, _activeFilters, _activeSearchText)
        End If
        If e.Action = NotifyCollectionChangedAction.Remove Then
            For Each rawCue As Object In e.OldItems
                RemoveRawCueVM(DirectCast(rawCue, Cue))
            Next
        End If
        If e.Action = NotifyCollectionChangedAction.Reset Then
            ' Reset events carry no old items, so the view models to drop are taken from
            ' _unfilteredCues instead.
            For Each vm As CueVM In _unfilteredCues.ToList
                RemoveRawCueVM(vm.BackingCue)
            Next
            _unfilteredCues.Clear()
            _filteredCues.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Builds the cue's view model, which finds other cues' view models through CueVmSource.
    ''' </summary>
    Private Sub AddRawCueVM(rawCue As Cue)
        Dim vm = CueViewModelBuilder.Build(rawCue)
        vm.CueVmSource = Me
        _unfilteredCues.Add(vm)
    End Sub

    ' Remove the rawCue and rawVM from the unfiltered collection and the filtered list (as necessary)
    Private Sub RemoveRawCueVM(rawCue As Cue)
        ' Loops over a snapshot because Remove edits the list. Matching is by reference and stops
        ' at the first match, so a cue without a view model leaves both lists unchanged.
        For Each vm In Unfiltered.ToList
            If vm.BackingCue Is rawCue Then
                Unfiltered.Remove(vm)
                _filteredCues.Remove(vm)
                Return
            End If
        Next
    End Sub

    Private _useAndFilter As Boolean = False
    Public Property UseAndFilter As Boolean
        Get
            Return _useAndFilter
        End Get
        Set(value As Boolean)
            ' Setting the current value does nothing. A real change notifies and reruns FilterBy
            ' with the stored tags, filters and search text.
            If value <> _useAndFilter Then
                _useAndFilter = value
                NotifyPropertyChanged("UseAndFilter")
                FilterBy(_activeTags, _activeFilters, _activeSearchText)
            End If
        End Set
    End Property
End Class
End Namespace
