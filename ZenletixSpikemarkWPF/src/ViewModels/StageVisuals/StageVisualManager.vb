' Keeps a 3D scene in step with a live list of stagehand view models and hands out viewports that
' show it. The constructor builds the main DXViewportView and its stage control. When that control
' loads, it creates the VisualizerSelectionManager and adds a DynamicSceneryController for each
' motor stagehand already in the source. After that, the source's CollectionChanged events add and
' remove controllers. Two dictionaries map stagehands to controllers and back and always change
' together, and every WPF render pass, throttled to a frame cap, calls each controller's OnUpdate.
Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports System.Collections.ObjectModel
Imports Zenletix.DataStructures
Imports System.Collections.Specialized
Imports Ab3d.DirectX.Controls

Namespace ViewModels.StageVisuals

Public Class StageVisualManager
    Implements StagehandToVisualMapper, IStageViewProvider
#Region "Debug"
    Private Shared _frameRateCap As Integer = 60 'Our frame rate cap. Will need to fine-tune this with tests of DirectX.

    ''' <summary>
    ''' Computed once, when the shared fields initialize: 1.0 / 60 ≈ 0.0167 s. Changing
    ''' _frameRateCap later at runtime does not change this value.
    ''' </summary>
    Private Shared _minSecondsBetweenFrames As Double = 1.0 / _frameRateCap   'Used to determine how often to update frame
    ''' <summary>
    ''' Tick count (100 ns units) of the last pass that updated the controllers. Because it starts
    ''' at 0, the first render pass always updates.
    ''' </summary>
    Private _lastFrameTime As Long = 0

    Private Shared Function GetADispatcher() As System.Windows.Threading.Dispatcher
        Return Application.Current.Dispatcher
    End Function

#End Region

#Region "Properties"

    Private _stageModel As StageModel

    Private _mainViewport As DXViewportView
    Private _mainStageControl As StageModelControlActual
    Private _mainVisualizer As VisualizerVM
    Public ReadOnly Property MainDxViewport As DXViewportView
        Get
            Return _mainViewport
        End Get
    End Property
    Public ReadOnly Property MainStageControl As StageModelControlActual
        Get
            Return _mainStageControl
        End Get
    End Property

    ''' <summary>
    ''' VisualizerVMs made by CreateStageControl. Each one leaves this list when it raises Closing.
    ''' </summary>
    Private _secondaryViewports As ObservableCollection(Of VisualizerVM)
    ''' <summary>
    ''' Views made by CreateNewStageView. Each one leaves this list when it raises Unloaded.
    ''' </summary>
    Private _independentViewports As ObservableCollection(Of DXViewportView)

    Private _stagehandSource As UniqueObservableList(Of StagehandVM)
    Public ReadOnly Property StagehandSource As UniqueObservableList(Of StagehandVM)
        Get
            Return _stagehandSource
        End Get
    End Property

    Public Property StageProvider As Zenletix.SpikemarkCore.IStageProvider Implements IStageViewProvider.StageProvider

    ''' <summary>
    ''' Forward map from each motor stagehand to the controller that draws it. The add and remove
    ''' methods below keep it the exact inverse of _visualToStagehand.
    ''' </summary>
    Private _stagehandToVisual As ObservableDictionary(Of StagehandVM, DynamicSceneryController)
    Public Property StagehandToVisual As ObservableDictionary(Of StagehandVM, DynamicSceneryController) Implements StagehandToVisualMapper.StagehandToVisual
        Get
            Return _stagehandToVisual
        End Get
        Set(value As ObservableDictionary(Of StagehandVM, DynamicSceneryController))
            _stagehandToVisual = value
        End Set
    End Property

    Private _visualToStagehand As ObservableDictionary(Of DynamicSceneryController, StagehandVM)
    Public Property VisualToStagehand As ObservableDictionary(Of DynamicSceneryController, StagehandVM) Implements StagehandToVisualMapper.VisualToStagehand
        Get
            Return _visualToStagehand
        End Get
        Set(value As ObservableDictionary(Of DynamicSceneryController, StagehandVM))
            _visualToStagehand = value
        End Set
    End Property

    Private _StagehandSelectionManager As IStagehandSelectionManager
    Public ReadOnly Property StagehandSelectionManager As IStagehandSelectionManager
        Get
            Return _StagehandSelectionManager
        End Get
    End Property

    ''' <summary>
    ''' Stays Nothing until the main stage control first raises Loaded.
    ''' </summary>
    Public Property VisualizerSelectionManager As VisualizerSelectionManager
#End Region

#Region "Constructor"
    ''' <summary>
    ''' The main viewport and stage control must exist before Loaded and DXSceneInitialized can be
    ''' hooked on them. The source's current items are not read here; they get visuals only once the
    ''' main control loads.
    ''' </summary>
    Public Sub New(stagehandSource As UniqueObservableList(Of StagehandVM), stagehandSelectionManager As StagehandSelectionManager, stageProvider As Zenletix.SpikemarkCore.IStageProvider)
        'Initialize
        _StagehandSelectionManager = stagehandSelectionManager
        _stagehandSource = stagehandSource
        Me.StageProvider = stageProvider

        _secondaryViewports = New ObservableCollection(Of VisualizerVM)
        _independentViewports = New ObservableCollection(Of DXViewportView)

        CreateMainViewport()
        'Events
        AddHandler _stagehandSource.CollectionChanged, AddressOf OnStagehandSourceChanged


        'Create a DXViewportView control.
        'Set it's properties
        'Pass in an existing viewport3d to the secondary DXViewportView
        'Pass these DXViewportViews to the secondary StageControls.
        AddHandler MainStageControl.Loaded, AddressOf OnSceneLoaded
        AddHandler MainDxViewport.DXSceneInitialized, AddressOf OnDxSceneLoaded
        AddHandler Media.CompositionTarget.Rendering, AddressOf OnRendering 'This function calls before each frame is rendered.
        ' Both maps start empty. OnSceneLoaded fills them from the source once the main control
        ' loads.
        StagehandToVisual = New ObservableDictionary(Of StagehandVM, DynamicSceneryController)
        VisualToStagehand = New ObservableDictionary(Of DynamicSceneryController, StagehandVM)
    End Sub

#End Region

#Region "Loading Functions"

    ''' <summary>
    ''' Runs on every Loaded of the main stage control, so a reload creates a fresh
    ''' VisualizerSelectionManager. Re-adding the source does no harm, because AddStagehandToVisual
    ''' skips stagehands that are already mapped.
    ''' </summary>
    Private Sub OnSceneLoaded()
        VisualizerSelectionManager = New VisualizerSelectionManager(Me, StagehandSelectionManager, _mainVisualizer, _secondaryViewports)
        InitializeStagehandSource()
    End Sub
    Private Sub OnDxSceneLoaded()
    End Sub

#End Region

#Region "Rendering Functions"


    ''' <summary>
    ''' WPF calls this before every frame, which can be far more often than the cap. Ticks are 100
    ''' ns, so dividing by 10^7 gives seconds. For example, 200,000 ticks is 0.02 s, which is at
    ''' least 0.0167 s, so the controllers update and the clock resets. 100,000 ticks is 0.01 s, so
    ''' that pass is skipped.
    ''' </summary>
    Private Sub OnRendering(sender As Object, e As EventArgs)
        Dim currentTime As Long = System.DateTime.Now.Ticks
        Dim timeSinceLastFrame As Double = (currentTime - _lastFrameTime) / (10.0 ^ 7)

        If timeSinceLastFrame >= _minSecondsBetweenFrames Then
            _lastFrameTime = currentTime
            UpdateMotorModels()
        End If
    End Sub

    ''' <summary>
    ''' Controllers exist only for motor stagehands, so only those are refreshed.
    ''' </summary>
    Private Sub UpdateMotorModels()

        For Each item In StagehandToVisual
            item.Value.OnUpdate()

        Next

    End Sub

#End Region

#Region "StagehandSource Functions"
    ''' <summary>
    ''' Only MotorVM stagehands get a controller. Other types, and stagehands already mapped, are
    ''' ignored, so adding one item twice still yields one visual. The VisualGroup goes only into
    ''' the main viewport's Viewport3D.
    ''' </summary>
    Private Sub AddStagehandToVisual(stagehand As StagehandVM)
        If (Not _stagehandToVisual.ContainsKey(stagehand)) Then
            Dim motorVm = TryCast(stagehand, MotorVM)
            If (motorVm IsNot Nothing) Then
                Dim model3d As New DynamicSceneryController(motorVm)
                _stagehandToVisual.Add(stagehand, model3d)
                _visualToStagehand.Add(model3d, stagehand)
                _mainViewport.Viewport3D.Children.Add(model3d.VisualGroup)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Undoes AddStagehandToVisual: the visual leaves the main Viewport3D and both map entries are
    ''' removed. A stagehand with no controller, such as a non-motor one, is a no-op.
    ''' </summary>
    Private Sub RemoveStagehandFromVisual(stagehand As StagehandVM)
        Dim model3D As DynamicSceneryController = Nothing
        If (_stagehandToVisual.TryGetValue(stagehand, model3D)) Then
            _mainViewport.Viewport3D.Children.Remove(model3D.VisualGroup)
            _stagehandToVisual.Remove(stagehand)
            _visualToStagehand.Remove(model3D)
        End If
    End Sub

    Private Sub InitializeStagehandSource()

        For Each stagehand As StagehandVM In StagehandSource
            AddStagehandToVisual(stagehand)
        Next

    End Sub
    ''' <summary>
    ''' Only the Add and Remove actions are handled; Replace, Move and Reset change no visuals.
    ''' Non-motor stagehands and duplicates are filtered out inside AddStagehandToVisual.
    ''' </summary>
    Private Sub OnStagehandSourceChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        If e.Action = NotifyCollectionChangedAction.Add Then

            For Each stagehand As StagehandVM In e.NewItems
                AddStagehandToVisual(stagehand)
            Next
        ElseIf e.Action = NotifyCollectionChangedAction.Remove Then


            For Each stagehand As StagehandVM In e.OldItems
                RemoveStagehandFromVisual(stagehand)
            Next

        End If
    End Sub
#End Region

#Region "Stage Control Functions"
    ''' <summary>
    ''' Returns the stage control of a new VisualizerVM wrapped around a viewport built from the
    ''' main one. The main viewport is created first if it is missing, because the secondary
    ''' viewport is constructed from it.
    ''' </summary>
    Public Function CreateStageControl() As StageModelControlActual
        If _mainViewport Is Nothing Then CreateMainViewport()
        Dim returnViewport As DXViewportView = CreateSecondaryViewport()
        Dim returnVisualizer As New VisualizerVM(returnViewport, StageProvider)
        _secondaryViewports.Add(returnVisualizer)
        ' The VisualizerVM raises Closing whenever its control unloads. That event is what drops
        ' it from the list.
        AddHandler returnVisualizer.Closing, AddressOf OnSecondaryViewportClosing
        Return returnVisualizer.StageControl
    End Function

    ''' <summary>
    ''' Sets _mainViewport, _mainVisualizer and _mainStageControl together. The constructor hooks
    ''' events on the control and the viewport right after this runs.
    ''' </summary>
    Private Sub CreateMainViewport()
        Dim viewport3d As New System.Windows.Controls.Viewport3D With {
            .Name = "Viewport3D1"}

        _mainViewport = New DXViewportView With {
            .Name = "DXViewportView",
            .PresentationType = DXView.PresentationTypes.DirectXImage,
            .BackgroundColor = Colors.Transparent,
            .Viewport3D = viewport3d
        }
        _mainVisualizer = New VisualizerVM(_mainViewport, StageProvider)
        _mainStageControl = _mainVisualizer.StageControl
    End Sub
    ''' <summary>
    ''' Builds the new view from MainDxViewport plus its own empty Viewport3D, with transparency
    ''' sorting turned on. VisualizerVM disposes a viewport on unload only when its ChildDXViews is
    ''' empty.
    ''' </summary>
    Private Function CreateSecondaryViewport() As DXViewportView

        Dim viewport3d As New System.Windows.Controls.Viewport3D()

        Return New DXViewportView(MainDxViewport, viewport3d, True) With {.IsTransparencySortingEnabled = True}
    End Function

    ''' <summary>
    ''' Unlike CreateStageControl, the view returned here gets its own Viewport3D with no link to
    ''' the main viewport, and it is not wrapped in a VisualizerVM. The name is only a suffix: "2"
    ''' gives Viewport3D2 and DXViewportView2.
    ''' </summary>
    Private Function IStageViewProvider_CreateNewStageView(Optional name As String = "") As DXViewportView Implements IStageViewProvider.CreateNewStageView
        Dim viewport3d As New System.Windows.Controls.Viewport3D With {
           .Name = $"Viewport3D{name}"
       }

        Dim newViewport As New DXViewportView With {
            .Name = $"DXViewportView{name}",
            .PresentationType = DXView.PresentationTypes.DirectXImage,
            .BackgroundColor = Colors.Transparent,
            .Viewport3D = viewport3d
        }
        _independentViewports.Add(newViewport)
        AddHandler newViewport.Unloaded, AddressOf OnIndependentViewportClosing
        Return newViewport
    End Function

#End Region

#Region "Closing Functions"
    Private Sub OnSecondaryViewportClosing(sender As Object, e As EventArgs)
        _secondaryViewports.Remove(CType(sender, VisualizerVM))
        RemoveHandler CType(sender, VisualizerVM).Closing, AddressOf OnSecondaryViewportClosing
    End Sub

    ''' <summary>
    ''' Detaching the handler along with the list removal leaves the manager holding no reference to
    ''' the unloaded view.
    ''' </summary>
    Private Sub OnIndependentViewportClosing(sender As Object, e As EventArgs)
        _independentViewports.Remove(CType(sender, DXViewportView))
        RemoveHandler CType(sender, DXViewportView).Unloaded, AddressOf OnIndependentViewportClosing
    End Sub




#End Region


End Class

End Namespace
