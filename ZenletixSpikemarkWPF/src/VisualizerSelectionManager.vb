' Keeps the highlight on 3D scenery visuals in step with a stagehand selection, and turns mouse
' clicks on those visuals into selection changes. It listens to three collections: the mapper's
' stagehand-to-controller pairs, the selection manager's SelectedStagehands, and the visualizer
' providers, each of which brings its own DXEventManager3D. Mapped controllers have their event
' sources registered with the main event manager and with each provider's manager, so a click in
' any of those views reaches OnModelMouseClick. A click only changes the selection manager; the
' resulting SelectedStagehands change then selects or unselects visuals here, and _selectedVisuals
' records which ones are highlighted.
Imports System.Windows
Imports System.Windows.Media.Media3D
Imports Ab3d.DirectX
Imports Ab3d.DirectX.Common.EventManager3D
Imports Ab3d.DirectX.Utilities
Imports Zenletix.SpikemarkCore.Log
Imports Zenletix.SpikemarkWPF.Log
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports Zenletix.SpikemarkWPF.ViewModels.StageVisuals
Imports System.Collections.Specialized

Public Class VisualizerSelectionManager
    Private _StagehandModelMapper As StagehandToVisualMapper

    Public Property StagehandModelMapper() As StagehandToVisualMapper
        Get
            Return _StagehandModelMapper
        End Get
        Set(Value As StagehandToVisualMapper)
            _StagehandModelMapper = Value
        End Set
    End Property

    Private _StagehandSelectionManager As IStagehandSelectionManager

    Public Property StagehandSelectionManager() As IStagehandSelectionManager
        Get
            Return _StagehandSelectionManager
        End Get
        Set(Value As IStagehandSelectionManager)
            _StagehandSelectionManager = Value
        End Set
    End Property

    Private _mainEventManagerProvider As IEventManagerProvider
    ''' <summary>
    ''' Read from the provider on each access rather than stored, so it follows whatever manager the
    ''' provider currently returns.
    ''' </summary>
    Private ReadOnly Property _mainDxEventManager As DXEventManager3D
        Get
            Return _mainEventManagerProvider.EventManager()
        End Get
    End Property

    ''' <summary>
    ''' Each item is iterated as an IEventManagerProvider and supplies one more event manager
    ''' besides the main one.
    ''' </summary>
    Private _eventManagerProviders As ObjectModel.ObservableCollection(Of VisualizerVM)
    ''' <summary>
    ''' Records the visuals this class has highlighted. It is needed because a Reset of
    ''' SelectedStagehands carries no old items to unselect.
    ''' </summary>
    Private _selectedVisuals As List(Of ISelectable)

    Public Sub New(mapper As StagehandToVisualMapper, stagehandSelectionManager As IStagehandSelectionManager, mainEventManagerProvider As IEventManagerProvider, eventManagerProviders As ObjectModel.ObservableCollection(Of VisualizerVM))
        Me.StagehandModelMapper = mapper
        Me.StagehandSelectionManager = stagehandSelectionManager
        Me._mainEventManagerProvider = mainEventManagerProvider
        Me._eventManagerProviders = eventManagerProviders

        AddHandler eventManagerProviders.CollectionChanged, AddressOf OnEventManagerProviderCollectionChanged

        Me._selectedVisuals = New List(Of ISelectable)

        AddHandler mapper.StagehandToVisual.CollectionChanged, AddressOf OnStagehandVisualMappingChanged
        AddHandler stagehandSelectionManager.SelectedStagehands.CollectionChanged, AddressOf OnSelectedStagehandCollectionChanged

#Disable Warning BC42016
        ' Controllers that are already mapped are made selectable before the registrations below,
        ' because registering reads each controller's EventSource, which EnableSelectable creates
        ' when it is missing.
        For Each np As KeyValuePair(Of StagehandVM, DynamicSceneryController) In mapper.StagehandToVisual
            EnableSelectable(np.Value)
        Next
#Enable Warning BC42016

        Me.InitializeEventManagerRegistrations()

    End Sub

    Private Sub OnEventManagerProviderCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        Select Case e.Action
            Case NotifyCollectionChangedAction.Add
                ' A newly added view gets every currently mapped controller registered with its
                ' manager, and a removed view has them all deregistered. Only Add and Remove are
                ' handled.
                For Each newProvider As IEventManagerProvider In e.NewItems
                    Me.InitializeRegistrations(newProvider.EventManager)
                Next
            Case NotifyCollectionChangedAction.Remove
                For Each oldProvider As IEventManagerProvider In e.OldItems
#Disable Warning BC42016
                    For Each np As KeyValuePair(Of StagehandVM, DynamicSceneryController) In Me.StagehandModelMapper.StagehandToVisual
                        DeregisterModelWithEventManager(np.Value, oldProvider.EventManager)
                    Next
#Enable Warning BC42016
                Next
        End Select

    End Sub

    Private Sub OnStagehandVisualMappingChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        Select Case e.Action
            Case NotifyCollectionChangedAction.Add
#Disable Warning BC42016
                ' Items here are key/value pairs. EnableSelectable runs before registration so
                ' that the event source exists by the time it is registered.
                For Each np As KeyValuePair(Of StagehandVM, DynamicSceneryController) In e.NewItems
                    EnableSelectable(np.Value)
                    RegisterModelWithEventManagers(np.Value)
                Next
#Enable Warning BC42016
            Case NotifyCollectionChangedAction.Remove
#Disable Warning BC42016
                For Each np As KeyValuePair(Of StagehandVM, DynamicSceneryController) In e.OldItems
                    ' Removing a mapping drops the controller from _selectedVisuals and detaches
                    ' the click handler, then removes its event source from the main manager and
                    ' every provider's manager.
                    DisableSelectable(np.Value)
                    DeregisterModelWithEventManagers(np.Value)
                Next
#Enable Warning BC42016
        End Select
    End Sub

    Private Sub OnSelectedStagehandCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        Select Case e.Action
            Case NotifyCollectionChangedAction.Add
#Disable Warning BC42016
                ' Added and removed stagehands are highlighted or unhighlighted one by one.
                ' Replace and Move change nothing here.
                For Each sel As StagehandVM In e.NewItems
                    Me.AddStagehandToSelection(sel)
                Next
#Enable Warning BC42016
            Case NotifyCollectionChangedAction.Remove
#Disable Warning BC42016
                For Each sel As StagehandVM In e.OldItems
                    Me.RemoveStagehandFromSelection(sel)
                Next
#Enable Warning BC42016
            Case NotifyCollectionChangedAction.Reset
                Me.ClearVisualSelections()
            Case NotifyCollectionChangedAction.Replace
            Case NotifyCollectionChangedAction.Move
        End Select
    End Sub

    Private Sub OnSelectedStagehandChanged(stagehand As StagehandVM)
        Me.ClearVisualSelections()
        Me.AddStagehandToSelection(stagehand)
    End Sub

    Private Sub OnSelectedStagehandsChanged(selectedStagehands As ObjectModel.ObservableCollection(Of StagehandVM))
        Me.ClearVisualSelections()

#Disable Warning BC42016
        For Each stagehand As StagehandVM In selectedStagehands
            Me.AddStagehandToSelection(stagehand)
        Next
#Enable Warning BC42016
    End Sub

    Private Sub AddStagehandToSelection(stagehand As StagehandVM)
        If Not stagehand Is Nothing Then
            Dim v As DynamicSceneryController = Nothing
            ' A stagehand with no mapped controller leaves v as Nothing and is ignored.
            Me.StagehandModelMapper.StagehandToVisual.TryGetValue(stagehand, v)

            If Not v Is Nothing Then
                Me._selectedVisuals.Add(v)
                v.SelectVisual()
            End If
        End If
    End Sub

    Private Sub RemoveStagehandFromSelection(stagehand As StagehandVM)
        If Not stagehand Is Nothing Then
            Dim v As DynamicSceneryController = Nothing
            Me.StagehandModelMapper.StagehandToVisual.TryGetValue(stagehand, v)

            If Not v Is Nothing Then
                ' List.Remove takes out the first matching entry and does nothing if the visual
                ' was not recorded.
                Me._selectedVisuals.Remove(v)
                v.UnselectVisual()
            End If
        End If
    End Sub

    Private Sub EnableSelectable(selectable As DynamicSceneryController)
        ' The event source is created on first use, and the click handler is then attached to it.
        If selectable.EventSource Is Nothing Then
            selectable.InitializeSelectable()
        End If
        AddHandler selectable.EventSource.MouseClick, AddressOf OnModelMouseClick

    End Sub

    Private Sub DisableSelectable(selectable As DynamicSceneryController)
        ' The visual is dropped from the record without UnselectVisual being called.
        If Me._selectedVisuals.Contains(selectable) Then
            Me._selectedVisuals.Remove(selectable)
        End If

        RemoveHandler selectable.EventSource.MouseClick, AddressOf OnModelMouseClick
    End Sub

    Private Sub InitializeEventManagerRegistrations()
        ' The main manager is registered first, then the manager of each provider present at
        ' construction; later providers are picked up through the CollectionChanged handler.
        Me.InitializeRegistrations(Me._mainDxEventManager)

#Disable Warning BC42016
        For Each eventManagerProvider As IEventManagerProvider In Me._eventManagerProviders
            Me.InitializeRegistrations(eventManagerProvider.EventManager)
        Next
#Enable Warning BC42016
    End Sub

    Private Sub InitializeRegistrations(eventManager As DXEventManager3D)
#Disable Warning BC42016
        For Each np In Me.StagehandModelMapper.StagehandToVisual
            RegisterModelWithEventManager(np.Value, eventManager)
        Next
#Enable Warning BC42016
    End Sub

    Private Sub RegisterModelWithEventManagers(model As DynamicSceneryController)
        Me.RegisterModelWithEventManager(model, Me._mainDxEventManager)

#Disable Warning BC42016
        For Each eventManagerProvider As IEventManagerProvider In Me._eventManagerProviders
            Me.RegisterModelWithEventManager(model, eventManagerProvider.EventManager)
        Next
#Enable Warning BC42016
    End Sub

    Private Sub RegisterModelWithEventManager(model As DynamicSceneryController, eventManager As DXEventManager3D)
        ' When selectable is set, its event source is registered so that clicks on it raise
        ' MouseClick through this manager. Otherwise the model's visual group is registered as
        ' excluded.
        Dim selectable As ISelectable = model

        If selectable Is Nothing Then
            eventManager.RegisterExcludedVisual3D(model.VisualGroup)
        Else
            eventManager.RegisterEventSource3D(selectable.EventSource)
        End If
    End Sub

    Private Sub DeregisterModelWithEventManagers(model As DynamicSceneryController)
        Me.DeregisterModelWithEventManager(model, Me._mainDxEventManager)

#Disable Warning BC42016
        For Each eventManagerProvider As IEventManagerProvider In Me._eventManagerProviders
            Me.DeregisterModelWithEventManager(model, eventManagerProvider.EventManager)
        Next
#Enable Warning BC42016
    End Sub

    Private Sub DeregisterModelWithEventManager(model As DynamicSceneryController, eventManager As DXEventManager3D)
        ' Mirrors RegisterModelWithEventManager branch for branch, so passing the same model and
        ' manager undoes what registration added.
        Dim selectable As ISelectable = model

        If selectable Is Nothing Then
            eventManager.RemoveExcludedVisual3D(model.VisualGroup)
        Else
            eventManager.RemoveEventSource3D(selectable.EventSource)
        End If
    End Sub

    Private Sub OnModelMouseClick(sender As Object, e As MouseButton3DEventArgs)
        ' Holding either Ctrl key switches clicks to multi-select.
        Dim multiSelectIsActive As Boolean = (Input.Keyboard.IsKeyDown(Input.Key.LeftCtrl) Or Input.Keyboard.IsKeyDown(Input.Key.RightCtrl))
        ' The hit event source's CustomData carries the clicked selectable; a hit without a ray
        ' result, an event source or CustomData is ignored.
        If Not e.RayHitResult Is Nothing AndAlso Not e.HitEventSource3D Is Nothing AndAlso Not e.HitEventSource3D.CustomData Is Nothing Then
            Dim selectable As ISelectable = TryCast(e.HitEventSource3D.CustomData, ISelectable)

            ' NOTE: Different modifier key may be used then CtrlKey
            If Not selectable Is Nothing Then
                ' The mapper's reverse lookup turns the clicked visual back into its stagehand.
                Dim stagehand As StagehandVM = Me.StagehandModelMapper.VisualToStagehand(selectable)

                If Not stagehand Is Nothing Then
                    ' For example, with Ctrl held, clicking a selected stagehand removes it and
                    ' clicking an unselected one adds it; without Ctrl, the click makes it the
                    ' only selection, whatever was selected before.
                    If multiSelectIsActive AndAlso Me.StagehandSelectionManager.StagehandIsSelected(stagehand) Then
                        Me.StagehandSelectionManager.RemoveFromSelection(stagehand)
                    ElseIf multiSelectIsActive Then
                        Me.StagehandSelectionManager.AddToSelection(stagehand)
                    Else
                        Me.StagehandSelectionManager.SelectSingleStagehand(stagehand)
                    End If
                End If
                ' Else:
                '    No Stagehand Found at given location
            End If
        End If
    End Sub

    Private Sub ClearVisualSelections()
        ' Each recorded visual is unselected before the list is emptied; an empty list skips both
        ' steps.
        If Me._selectedVisuals.Count > 0 Then
#Disable Warning BC42016
            For Each v As ISelectable In Me._selectedVisuals
                v.UnselectVisual()
            Next
#Enable Warning BC42016

            Me._selectedVisuals.Clear()
        End If
    End Sub
End Class
