Imports ZENLETIX.DataStructures
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Windows.Threading

Namespace Models

    ''' <summary>
    ''' Used to filter stagehands based on tags.
    ''' </summary>
    Public Class FilterableStagehands
        Inherits BaseViewModel
        Implements IStagehandVMProvider
        Implements IFilterable(Of StagehandVM)
        Implements IViewModelBuilder(Of Stagehand, StagehandVM)

#Region "Private Fields"

        ''' <summary>
        ''' The filtered list views of the stagehands.
        ''' </summary>
        Private ReadOnly _filteredStagehands As New UniqueObservableList(Of StagehandVM)

        ''' <summary>
        ''' The currently active tags.
        ''' </summary>
        Private _activeTags As IEnumerable(Of Tag(Of StagehandVM))

        ''' <summary>
        ''' The currently active filters.
        ''' </summary>
        Private _activeFilters As IEnumerable(Of Filter(Of StagehandVM))

        ''' <summary>
        ''' The current search text.
        ''' </summary>
        Private _activeSearchText = ""

        ''' <summary>
        ''' The list of unfiltered stagehands under distribution.
        ''' </summary>
        Private ReadOnly _unfilteredStagehands As New UniqueObservableList(Of StagehandVM)

        ''' <summary>
        ''' The list of unfiltered stagehands under distribution.
        ''' </summary>
        Private _rawUnfilteredStagehands As New StagehandCollection()

        ''' <summary>
        ''' Indicates whether or not to filter and that only stagehands with all filters should be shown.
        ''' </summary>
        Private _useAndFilter As Boolean = False

        Private _stagehandViewModelFactory As IViewModelFactory(Of Stagehand, StagehandVM)

#End Region

#Region "Constructors"

        ''' <summary>
        ''' The collection created with the field gets no CollectionChanged handler here. Only
        ''' assigning RawUnfiltered hooks up change tracking.
        ''' </summary>
        Public Sub New()
            MyBase.New(False)
            _activeTags = New List(Of Tag(Of StagehandVM))()
            _activeFilters = New List(Of Filter(Of StagehandVM))()
        End Sub

        ''' <summary>
        ''' RawUnfiltered is assigned before any ViewModelBuilder exists, so no view models are
        ''' built yet. The ViewModelBuilder setter builds them later.
        ''' </summary>
        Public Sub New(stagehands As StagehandCollection)
            MyBase.New(False)
            RawUnfiltered = stagehands
            _activeTags = New List(Of Tag(Of StagehandVM))()
            _activeFilters = New List(Of Filter(Of StagehandVM))()
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' The filtered list of stagehands..
        ''' </summary>
        Public ReadOnly Property Filtered As UniqueObservableList(Of StagehandVM)
            Get
                Return _filteredStagehands
            End Get
        End Property


        ''' <summary>
        ''' The unfiltered list of stagehands.
        ''' </summary>
        Public ReadOnly Property Unfiltered As IList(Of StagehandVM)
            Get
                Return _unfilteredStagehands
            End Get
        End Property

        ''' <summary>
        ''' The unfiltered list of stagehands.
        ''' </summary>
        Private Property RawUnfiltered As IList(Of Stagehand)
            Get
                Return _rawUnfilteredStagehands
            End Get
            Set(value As IList(Of Stagehand))
                If value Is _rawUnfilteredStagehands Then
                    Return
                End If

                ' The handler is detached before the old view models are torn down, so removals
                ' from the old collection are no longer tracked.
                If _rawUnfilteredStagehands IsNot Nothing Then
                    RemoveHandler _rawUnfilteredStagehands.CollectionChanged, AddressOf HandleRawUnfilteredCollectionChanged

                    ' This iterates a snapshot because RemoveRawStagehand removes from
                    ' _unfilteredStagehands while the loop runs.
                    For Each stagehand In _unfilteredStagehands.ToList()
                        RemoveRawStagehand(stagehand.BackingStagehand)
                    Next
                    _unfilteredStagehands.Clear()
                End If

                ' The value must be a StagehandCollection. Any other IList fails this cast, and
                ' Nothing fails in the loop below.
                _rawUnfilteredStagehands = CType(value, StagehandCollection)
                For Each stagehand In _rawUnfilteredStagehands
                    AddRawStagehand(stagehand)
                Next
                AddHandler _rawUnfilteredStagehands.CollectionChanged, AddressOf HandleRawUnfilteredCollectionChanged

                NotifyPropertyChanged("RawUnfiltered")
                NotifyPropertyChanged("Unfiltered")
                NotifyPropertyChanged("Filtered")
            End Set
        End Property

        ''' <summary>
        ''' Indicates whether or not to filter and that only stagehands with all filters should be shown.
        ''' </summary>
        Public Property UseAndFilter As Boolean
            Get
                Return _useAndFilter
            End Get
            Set(value As Boolean)
                If value = _useAndFilter Then
                    Return
                End If

                _useAndFilter = value
                NotifyPropertyChanged("UseAndFilter")
                FilterBy(_activeTags, _activeFilters, _activeSearchText)
            End Set
        End Property

        Public Property ViewModelBuilder As IViewModelFactory(Of Stagehand, StagehandVM) Implements IViewModelBuilder(Of Stagehand, StagehandVM).ViewModelBuilder
            Get
                Return _stagehandViewModelFactory
            End Get
            Set(value As IViewModelFactory(Of Stagehand, StagehandVM))
                _stagehandViewModelFactory = value

                ' The next line is important, it will prevent VMs having old data from passing filters after a ViewModelBuilder change
                _filteredStagehands.Clear()

                ' This is a sanity check
                If _unfilteredStagehands.Count < _rawUnfilteredStagehands.Count Then
                    _unfilteredStagehands.Clear()
                    For Each stagehand In RawUnfiltered
                        AddRawStagehand(stagehand)
                    Next
                End If

                ' Existing view models are refreshed through the new factory. The filtered list
                ' was cleared above, so FilterBy repopulates it.
                _stagehandViewModelFactory.UpdateAll(_unfilteredStagehands)
                FilterBy(_activeTags, _activeFilters, _activeSearchText)
            End Set
        End Property

#End Region

#Region "Stagehand Management"

        ''' <summary>
        ''' When no ViewModelBuilder is set, nothing happens, not even the PropertyChanged
        ''' subscription. Group members are built recursively with their group view model passed in,
        ''' and the group's member list is watched for later changes.
        ''' </summary>
        Private Sub AddRawStagehand(stagehand As Stagehand, Optional groupVm As MotorGroupVM = Nothing)
            If ViewModelBuilder IsNot Nothing Then
                Dim vm = ViewModelBuilder.Build(stagehand, groupVm)
                Unfiltered.Add(vm)

                Dim group = TryCast(vm, MotorGroupVM)
                If group IsNot Nothing Then
                    group.BackingMotorGroup.Motors.ToList().ForEach(
                        Sub(child)
                            AddRawStagehand(child, group)
                        End Sub)
                    AddHandler group.BackingMotorGroup.Motors.CollectionChanged, AddressOf HandleGroupMotorChildCollectionChanged
                End If

                ' We want to know if lighting.selected or status changes.
                AddHandler stagehand.PropertyChanged, AddressOf HandleStagehandStatusChange
            End If
        End Sub

        ''' <summary>
        ''' The status handler is detached even when no view model is found for the stagehand.
        ''' </summary>
        Private Sub RemoveRawStagehand(stagehand As Stagehand)
            ' Ok, since we're removing them, we don't need to know if their status has changed.
            RemoveHandler stagehand.PropertyChanged, AddressOf HandleStagehandStatusChange

            Dim vm = GetStagehandVmFromStagehand(stagehand)
            If vm IsNot Nothing Then

                ' Members are removed before the group itself, recursively, and the group's member
                ' handler is detached.
                Dim group = TryCast(stagehand, MotorGroup)
                If group IsNot Nothing Then
                    For Each child In group.Motors.ToList()
                        RemoveRawStagehand(child)
                    Next
                    RemoveHandler group.Motors.CollectionChanged, AddressOf HandleGroupMotorChildCollectionChanged
                End If

                ' The view model is removed from both lists, so Filtered never keeps one that
                ' Unfiltered no longer has.
                Unfiltered.Remove(vm)
                Filtered.Remove(vm)

            End If
        End Sub

        Private Function GetGroupVmFromGroup(group As MotorGroup) As MotorGroupVM
            ' This matches by reference, unlike GetStagehandVmFromStagehand, which matches by ID.
            ' It returns Nothing when there is no match, and the cast throws if the match is not a
            ' MotorGroupVM.
            Return CType(_unfilteredStagehands.ToList().FirstOrDefault(Function(vm)
                                                                           Return vm.BackingStagehand Is group
                                                                       End Function), MotorGroupVM)
        End Function

        Public Function GetStagehandVmFromStagehand(stagehand As Stagehand) As StagehandVM Implements IStagehandVMProvider.GetStagehandVmFromStagehand
            ' This matches by ID and returns the first match, or Nothing when none exists.
            Return _unfilteredStagehands.ToList().FirstOrDefault(Function(vm)
                                                                     Return vm.BackingStagehand.ID = stagehand.ID
                                                                 End Function)
        End Function

        Private Sub HandleRawUnfilteredCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            ' Additions need a refilter to show up in Filtered. Removals do not, because
            ' RemoveRawStagehand already takes them out of Filtered.
            If e.Action = NotifyCollectionChangedAction.Add Then
                For Each item In e.NewItems
                    AddRawStagehand(DirectCast(item, Stagehand))
                Next
                FilterBy(_activeTags, _activeFilters, _activeSearchText)
            End If

            If e.Action = NotifyCollectionChangedAction.Remove Then
                For Each item In e.OldItems
                    RemoveRawStagehand(DirectCast(item, Stagehand))
                Next
            End If

            ' A Reset carries no OldItems, so removal works from a snapshot of the unfiltered list,
            ' which also holds the view models the filter hides.
            If e.Action = NotifyCollectionChangedAction.Reset Then
                For Each item In _unfilteredStagehands.ToList()
                    RemoveRawStagehand(item.BackingStagehand)
                Next
                _filteredStagehands.Clear()
            End If
        End Sub

        Private Sub HandleGroupMotorChildCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            If e.Action = NotifyCollectionChangedAction.Add Then
                For Each item In e.NewItems
                    Dim childMotor = DirectCast(item, Motor)
                    ' A new member gets a view model only when its parent group is found and
                    ' already has one.
                    Dim parentGroup = _rawUnfilteredStagehands.GetGroupMotorFromChildMotor(childMotor)
                    If parentGroup IsNot Nothing Then
                        Dim groupVM = GetGroupVmFromGroup(parentGroup)
                        If groupVM IsNot Nothing Then
                            AddRawStagehand(childMotor, groupVM)
                        End If
                    End If
                Next
            End If

            If e.Action = NotifyCollectionChangedAction.Remove Then
                For Each item In e.OldItems
                    RemoveRawStagehand(DirectCast(item, Stagehand))
                Next
            End If

            ' This refilters for every action on a group's member list, removals included.
            FilterBy(_activeTags, _activeFilters, _activeSearchText)
        End Sub

        ''' <summary>
        ''' If stagehand changes status, and if we have active filters, refresh our filtered collection.
        ''' </summary>
        ''' <param name="sender">The sender of the event.</param>
        ''' <param name="e">The event args for the event.</param>
        Private Sub HandleStagehandStatusChange(sender As Object, e As PropertyChangedEventArgs)
            ' Only connection-state and State changes lead to a refilter. Any other property
            ' change is ignored.
            If e.PropertyName <> "StagehandConnectionStateChanged" And e.PropertyName <> "State" And e.PropertyName <> "State" Then
                Return
            End If
            ' Tag and name results do not depend on state, so a status change refilters only when
            ' at least one filter is active.
            Dim currentFilters As IEnumerable(Of Filter(Of StagehandVM)) = _activeFilters
            If currentFilters IsNot Nothing Then
                If currentFilters.Any() Then
                    FilterBy(_activeTags, _activeFilters, _activeSearchText)
                End If
            End If

        End Sub

#End Region

#Region "Filtration"

        Private Sub MarkAllStagehandsNotInFilteredSet()
            For Each stagehand In Unfiltered
                stagehand.IsIncludedInFilter = False
            Next
        End Sub

        ''' <summary>
        ''' Filter by tags and filters.
        ''' </summary>
        ''' <param name="tags">The tags to filter by.</param>
        ''' <param name="filters">The filters to filter by.</param>
        ''' <param name="searchText">The search text to filter by, if any.</param>
        Public Sub FilterBy(tags As IEnumerable(Of Tag(Of StagehandVM)), filters As IEnumerable(Of Filter(Of StagehandVM)), Optional searchText As String = "") Implements IFilterable(Of StagehandVM).FilterBy
            ' Yes unfortunately we have to do this; we must always filter by tag first.
            Dim dehydratedFilteredStagehands As IList(Of StagehandVM) = FilterByTags(tags)

            ' Only then can we chain on our other filters.
            dehydratedFilteredStagehands = FilterByFilters(dehydratedFilteredStagehands, filters)

            ' Followed by the search text.
            dehydratedFilteredStagehands = FilterByName(dehydratedFilteredStagehands, searchText)

            ' Add any new filteredStagehands...
            For Each stagehand In dehydratedFilteredStagehands
                ' In case of tag change, and in case of the name changing, we must handle this.
                GetADispatcher().Invoke(
                Sub()
                    ' Invoke is synchronous, so every addition is finished before the removal pass
                    ' below runs.
                    _filteredStagehands.Add(stagehand)
                End Sub)
            Next

            ' ...then remove everything that got filtered out.
            For Each stagehand In _filteredStagehands.ToList()
                ' Items that stay are marked included. Items that drop out are marked excluded
                ' before removal.
                If dehydratedFilteredStagehands.Contains(stagehand) Then
                    ' If it's still there, then include it in the filter set.
                    stagehand.IsIncludedInFilter = True
                Else
                    stagehand.IsIncludedInFilter = False
                    ' Otherwise remove it.
                    GetADispatcher().Invoke(
                    Sub()
                        _filteredStagehands.Remove(stagehand)
                    End Sub)

                End If
            Next

            ' Set the filter state so that the next time something needs to be added we can.
            _activeTags = tags
            ' The criteria are kept by reference so that later add, member and status events
            ' refilter with the same criteria. Changing these enumerables afterwards changes those
            ' later results.
            _activeFilters = filters
            _activeSearchText = searchText
        End Sub

        ''' <summary>
        ''' Take a list of stagehands, filter by our tags.
        ''' </summary>
        ''' <param name="tags">The tags to filter by.</param>
        ''' <returns>The filtered list of viewmodels.</returns>
        Private Function FilterByTags(tags As IEnumerable(Of Tag(Of StagehandVM))) As IList(Of StagehandVM)
            ' Must use the tags after this point...
            Dim filteredStagehands As IList(Of StagehandVM)
            ' tags must not be Nothing. An empty set of tags passes every unfiltered view model
            ' through.
            If tags.Any() Then
                ' Okay. What we want to do now is take the set of tags first.
                ' Doing a basic union will bring us into a weird state, so only do one set manipulatio at a time.
                ' the "master" viewmodel set will be that of the tags first. Stacking more filters will do more filtering.
                Dim tempViewModelSet As New UniqueObservableList(Of StagehandVM)
                For Each tag In tags
                    For Each sh In tag.TaggedItems
                        ' Add the individual motor viewmodels to the array.
                        tempViewModelSet.Add(sh)
                        ' If that viewmodel is a motor group we want to add it's sub motors to our tag filtered items as well.
                        Dim motorGroup = TryCast(sh.BackingStagehand, MotorGroup)
                        ' Tagging a group also includes its members. For example, a tag on group G
                        ' with motors M1 and M2 yields G, M1 and M2. Members without a view model
                        ' are skipped.
                        If motorGroup IsNot Nothing Then
                            For Each subMotor In motorGroup.Motors
                                Dim subMotorVm = GetStagehandVmFromStagehand(subMotor)
                                If subMotorVm IsNot Nothing Then
                                    tempViewModelSet.Add(subMotorVm)
                                End If
                            Next
                        End If
                    Next
                Next

                filteredStagehands = tempViewModelSet.ToList()
            Else
                ' If we have no tags, take all the unfiltered stagehands and throw it into the pipe.
                filteredStagehands = _unfilteredStagehands.ToList()
            End If

            Return filteredStagehands
        End Function

        ''' <summary>
        ''' Take a list of filtered viewmodels, filter by our active filters.
        ''' </summary>
        ''' <param name="filteredStagehands">The input filtered viewmodels (almost always by tags)</param>
        ''' <param name="filters">The filters to filter by.</param>
        ''' <returns>The filtered list of viewmodels.</returns>
        Private Function FilterByFilters(filteredStagehands As IEnumerable(Of StagehandVM), filters As IEnumerable(Of Filter(Of StagehandVM))) As IList(Of StagehandVM)
            If UseAndFilter Then
                Return AndFilter(filteredStagehands, filters)
            Else
                Return OrFilter(filteredStagehands, filters)
            End If
        End Function


        ''' <summary>
        ''' All filters are or filtered.
        ''' </summary>
        ''' <param name="filteredStagehands">The stagehand vms to filter.</param>
        ''' <param name="filters">The filters to filter by.</param>
        ''' <returns>The filtered stagehand vms.</returns>
        Private Function OrFilter(filteredStagehands As IEnumerable(Of StagehandVM), filters As IEnumerable(Of Filter(Of StagehandVM))) As IList(Of StagehandVM)
            ' With no filters, the input passes through unchanged. Otherwise each filter is
            ' applied to the same input and the results are unioned. For example, A matching {1,2}
            ' and B matching {2,3} yields {1,2,3}, and the order is not kept.
            If filters.Count < 1 Then
                Return filteredStagehands
            Else

                'Okay well, let's sneak our or filters in here...
                ' First let's just combine them...
                Dim hs As New HashSet(Of StagehandVM)
                For Each filter As Filter(Of StagehandVM) In filters
                    hs.UnionWith(filter.Filter(filteredStagehands).ToList())
                Next

                Return hs.ToList()

            End If
        End Function


        ''' <summary>
        ''' And filtered.
        ''' </summary>
        ''' <param name="filteredStagehands">The stagehand vms to filter.</param>
        ''' <param name="filters">The filters to filter by.</param>
        ''' <returns>The filtered stagehand vms.</returns>
        Private Function AndFilter(filteredStagehands As IEnumerable(Of StagehandVM), filters As IEnumerable(Of Filter(Of StagehandVM))) As IList(Of StagehandVM)
            ' Filters are applied in sequence, each to the previous result. For example, {1,2,3}
            ' through A gives {1,2}, then through B gives {2}. No filters returns the input
            ' unchanged.
            For Each filter As Filter(Of StagehandVM) In filters
                filteredStagehands = filter.Filter(filteredStagehands).ToList()
            Next

            Return filteredStagehands
        End Function

        ''' <summary>
        ''' Take an input set of viewmodels and filter by whether or not it's name contains a substring.
        ''' </summary>
        ''' <param name="filteredStagehands">The viewmodels to filter. Ideally pre-filtered by tag or filter.</param>
        ''' <param name="searchText">The substring to search for.</param>
        ''' <returns>The filtered list of viewmodels.</returns>
        Private Function FilterByName(filteredStagehands As IEnumerable(Of StagehandVM), searchText As String) As IEnumerable(Of StagehandVM)

            ' An empty or Nothing search text passes everything through. The match is a
            ' case-insensitive substring search using current-culture ToLower, so every Name must
            ' be non-null.
            If Not String.IsNullOrEmpty(searchText) Then
                filteredStagehands = filteredStagehands.Where(Function(stagehand) stagehand.Name.ToLower().Contains(searchText.ToLower)).ToList()
            End If

            Return filteredStagehands
        End Function


        Private Function GetADispatcher() As Dispatcher
            ' Without an application object, this falls back to the calling thread's dispatcher,
            ' which means the list changes run on that thread.
            If My.Application IsNot Nothing Then
                Return My.Application.Dispatcher
            End If
            Return Dispatcher.CurrentDispatcher
        End Function

#End Region

    End Class
End Namespace
