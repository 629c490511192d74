' Backs one stage control that displays a DXViewportView. It places the viewport inside the
' control, builds the stage floor model and the lights, sets the camera, and exposes the
' background gradient colors, which the control can reach through its DataContext. The floor model
' is rebuilt when the provider swaps its Stage or when the current Stage raises PropertyChanged,
' and its size is always read from the provider's Stage. The top gradient color follows the cue
' selection manager's IsSimulating flag. Handlers are detached on unload and attached again on a
' later load, and Closing tells the owner that the view is gone.
Imports System.ComponentModel
Imports Ab3d.Cameras
Imports Ab3d.DirectX.Controls
Imports Ab3d.DirectX.Utilities
Imports Ab3d
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Media3D
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace ViewModels.StageVisuals
Public Class VisualizerVM
    Implements INotifyPropertyChanged, IEventManagerProvider

#Region "Debug"
    ''' <summary>
    ''' Prefers the application's dispatcher and falls back to the calling thread's dispatcher when
    ''' there is no application object.
    ''' </summary>
    Public Shared Function GetADispatcher() As System.Windows.Threading.Dispatcher
        If My.Application IsNot Nothing Then
            Return My.Application.Dispatcher
        Else
            Return System.Windows.Threading.Dispatcher.CurrentDispatcher
        End If
    End Function


#End Region

#Region "Events"


    ''' <summary>
    ''' Raised from OnControlUnloaded every time the control unloads.
    ''' </summary>
    Public Event Closing As EventHandler

#End Region

#Region "Constants"
    ''' <summary>
    ''' Home camera pose used by MoveCameraToHome: heading 45, attitude -35, distance 180, offset 20
    ''' up, looking at the origin.
    ''' </summary>
    Private Shared ReadOnly DEFAULT_CAMERA_POSITION As New Vector3D(0.0, 20.0, 0.0)
    Private Const DEFAULT_CAMERA_HEADING As Double = 45.0
    Private Const DEFAULT_CAMERA_ATTITUDE As Double = -35.0
    Private Const DEFAULT_CAMERA_DISTANCE As Double = 180.0
    Private Shared ReadOnly DEFAULT_CAMERA_TARGET As New Point3D(0.0, 0.0, 0.0)
    Private Shared ReadOnly DEFAULT_CAMERA_ROTATION_CENTER As New Point3D(0.0, 0.0, 0.0)


    ''' <summary>
    ''' The top color differs between simulating (230 gray) and live (125 gray). The bottom color is
    ''' LightGray in both cases.
    ''' </summary>
    Private Shared _defaultBottomGradientColor As Color = Colors.LightGray
    Private Shared _simulatingTopGradientColor As Color = Color.FromRgb(230, 230, 230)
    Private Shared _liveTopGradientColor As Color = Color.FromRgb(125, 125, 125)

    Private Const MIN_CAMERA_DISTANCE As Double = 10.0
    Private Const MAX_CAMERA_DISTANCE As Double = 300.0


#End Region

#Region "Properties"

    Private _topGradientColor As Color
    Private _bottomGradientColor As Color
    ''' <summary>
    ''' The setters raise PropertyChanged only when the color actually changes, so
    ''' CalculateGradientColors can run repeatedly without extra binding updates.
    ''' </summary>
    Public Property BackgroundTopGradientColor As Color
        Get
            Return _topGradientColor
        End Get
        Set(value As Color)
            If _topGradientColor <> value Then
                _topGradientColor = value
                NotifyPropertyChanged("BackgroundTopGradientColor")
            End If
        End Set
    End Property
    Public Property BackgroundBottomGradientColor As Color
        Get
            Return _bottomGradientColor
        End Get
        Set(value As Color)
            If _bottomGradientColor <> value Then
                _bottomGradientColor = value
                NotifyPropertyChanged("BackgroundBottomGradientColor")
            End If
        End Set
    End Property

    Protected _viewport As DXViewportView

    ''' <summary>
    ''' Created together with the instance, so StageControl is never Nothing. The constructor sets
    ''' its DataContext to this object.
    ''' </summary>
    Private _stageControl As New StageModelControlActual()
    Public ReadOnly Property StageControl As StageModelControlActual
        Get
            Return _stageControl
        End Get
    End Property

    Private _eventManager As DXEventManager3D
    Public ReadOnly Property EventManager As DXEventManager3D Implements IEventManagerProvider.EventManager
        Get
            Return _eventManager
        End Get
    End Property

    Private ReadOnly _stageProvider As IStageProvider

    Private _stageModel As StageModel

    Private _stage As Stage
    ''' <summary>
    ''' Setting the same instance does nothing. Otherwise the handler moves from the old stage to
    ''' the new one, with a rebuild in between. RebuildStage takes its sizes from the provider's
    ''' Stage, not from this value.
    ''' </summary>
    Public Property Stage As Stage
        Get
            Return _stage
        End Get
        Set(value As Stage)
            If value IsNot _stage Then
                If _stage IsNot Nothing Then RemoveHandler _stage.PropertyChanged, AddressOf OnStagePropertyChanged
                _stage = value
                RebuildStage()
                If _stage IsNot Nothing Then AddHandler _stage.PropertyChanged, AddressOf OnStagePropertyChanged
            End If
        End Set
    End Property

#End Region

#Region "Constructor"
    ''' <summary>
    ''' Order matters here. _viewport and _eventManager must be set before Stage is assigned,
    ''' because the Stage setter calls RebuildStage, which uses both. The camera is pointed at the
    ''' viewport's Viewport3D before it is moved home.
    ''' </summary>
    Public Sub New(viewport As DXViewportView, stageProvider As IStageProvider)
        'Dependency injections

        _stageControl.DataContext = Me
        AddHandler _stageControl.Unloaded, AddressOf OnControlUnloaded
        AddHandler _stageControl.Loaded, AddressOf OnControlLoaded

        _viewport = viewport
        _eventManager = New DXEventManager3D(_viewport)
        _stageControl.ViewportBorder.Child = _viewport


        _stageProvider = stageProvider
        AddHandler _stageProvider.PropertyChanged, AddressOf OnStageProviderPropertyChanged
        Stage = _stageProvider.Stage

        _stageControl.Camera.TargetViewport3D = _viewport.Viewport3D
        MoveCameraToHome()
        Dim CommonModels As ModelVisual3D = GenerateCommonModelVisualElements()
        _viewport.Viewport3D.Children.Add(CommonModels)

        CalculateGradientColors()
        ' Show.Instance must already exist when this runs. This handler keeps the gradient in step
        ' with simulation mode.
        AddHandler Show.Instance.CueSelectionManager.PropertyChanged, AddressOf OnCueSelectionManagerPropertyChanged
    End Sub

#End Region

#Region "Camera Manipulators"
    ''' <summary>
    ''' Invoke runs the assignments synchronously on the dispatcher thread, so this can be called
    ''' from any thread and returns only after the camera is set.
    ''' </summary>
    Public Sub MoveCameraToHome()
        GetADispatcher.Invoke(Sub()
                                  _stageControl.Camera.Heading = DEFAULT_CAMERA_HEADING
                                  _stageControl.Camera.Attitude = DEFAULT_CAMERA_ATTITUDE
                                  _stageControl.Camera.Distance = DEFAULT_CAMERA_DISTANCE
                                  _stageControl.Camera.Offset = DEFAULT_CAMERA_POSITION
                                  _stageControl.Camera.TargetPosition = DEFAULT_CAMERA_TARGET
                                  _stageControl.Camera.RotationCenterPosition = DEFAULT_CAMERA_ROTATION_CENTER
                              End Sub)

    End Sub
    ''' <summary>
    ''' Changes only the target, the rotation center and the offset; heading, attitude and distance
    ''' keep their current values.
    ''' </summary>
    Public Sub MoveCameraToPoint(offset As Vector3D, targetPosition As Point3D, RotationCenterPosition As Point3D)
        GetADispatcher.Invoke(Sub()
                                  _stageControl.Camera.TargetPosition = targetPosition
                                  _stageControl.Camera.RotationCenterPosition = RotationCenterPosition
                                  _stageControl.Camera.Offset = offset
                              End Sub)
    End Sub

#End Region

#Region "XAMLLike Elements"

    ''' <summary>
    ''' Returns one ModelVisual3D holding four directional lights of different strengths and a dark
    ''' ambient light, so no face of the stage is left fully black. The constructor adds it to the
    ''' viewport once.
    ''' </summary>
    Private Function GenerateCommonModelVisualElements() As Media3D.ModelVisual3D
        Dim modelOutput As New Media3D.ModelVisual3D
        Dim modelGroup As New Media3D.Model3DGroup
        Dim dark As Color = Color.FromRgb(50, 50, 50)
        Dim semiLight = Color.FromRgb(100, 100, 100)
        Dim lighter = Color.FromRgb(150, 150, 150)
        Dim lightest = Color.FromRgb(200, 200, 200)

        modelGroup.Children.Add(New DirectionalLight With {.Direction = New Vector3D(&H0, -1, -1), .Color = lightest})
        modelGroup.Children.Add(New DirectionalLight With {.Direction = New Vector3D(&H0, -1, 1), .Color = dark})
        modelGroup.Children.Add(New DirectionalLight With {.Direction = New Vector3D(-1, -1, 1), .Color = semiLight})
        modelGroup.Children.Add(New DirectionalLight With {.Direction = New Vector3D(1, 1, 1), .Color = semiLight})
        modelGroup.Children.Add(New AmbientLight(dark))
        modelOutput.Content = modelGroup
        Return modelOutput
    End Function

#End Region

#Region "Helper Functins"
    ''' <summary>
    ''' The previous model is taken out of the viewport and the event manager before it is replaced.
    ''' With no provider stage, the floor is 75 wide, 50 deep and 0.5 high; otherwise it uses
    ''' StageWidth, StageDepth and StageHeight from the provider's stage. If the viewport has no
    ''' Viewport3D, the new model is created but not added.
    ''' </summary>
    Private Sub RebuildStage()
        If _stageModel IsNot Nothing And _viewport.Viewport3D IsNot Nothing Then
            _viewport.Viewport3D.Children.Remove(_stageModel)
            _eventManager.RemoveExcludedVisual3D(_stageModel)

        End If
        If _stageProvider.Stage Is Nothing Then
            _stageModel = New StageModel With {.Width = 75, .Depth = 50, .Height = 0.5}
        Else
            _stageModel = New StageModel With {.Width = _stageProvider.Stage.StageWidth, .Depth = _stageProvider.Stage.StageDepth, .Height = _stageProvider.Stage.StageHeight}
        End If
        If _viewport.Viewport3D IsNot Nothing Then
            _eventManager.RegisterExcludedVisual3D(_stageModel)
            _viewport.Viewport3D.Children.Add(_stageModel)
        End If
    End Sub

    ''' <summary>
    ''' Reacts only to the Stage property. The Stage setter then moves the stage handler and
    ''' rebuilds.
    ''' </summary>
    Private Sub OnStageProviderPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "Stage" Then
            Stage = _stageProvider.Stage
        End If
    End Sub
    ''' <summary>
    ''' Any property change on the stage rebuilds the model, whichever property it was.
    ''' </summary>
    Private Sub OnStagePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        RebuildStage()
    End Sub

    Private Sub OnCueSelectionManagerPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "IsSimulating" Then
            CalculateGradientColors()
        End If
    End Sub

    ''' <summary>
    ''' Example: while IsSimulating is True, the top becomes RGB 230,230,230; once it turns False,
    ''' the next call sets 125,125,125. The bottom color is assigned every time but notifies only
    ''' when it differs.
    ''' </summary>
    Private Sub CalculateGradientColors()
        If Show.Instance.CueSelectionManager.IsSimulating Then
            BackgroundTopGradientColor = _simulatingTopGradientColor
        Else
            BackgroundTopGradientColor = _liveTopGradientColor
        End If
        BackgroundBottomGradientColor = _defaultBottomGradientColor
    End Sub

    ''' <summary>
    ''' The viewport is disposed only when no child views remain on it. Closing is raised either
    ''' way, so the owner stops tracking this view. The shared handlers are removed here and
    ''' attached again by OnControlLoaded if the control is shown again.
    ''' </summary>
    Protected Overridable Sub OnControlUnloaded()
        If (_viewport.ChildDXViews Is Nothing OrElse _viewport.ChildDXViews.Count = 0) Then
            _viewport.Dispose()
        End If
        RemoveHandler _stageProvider.PropertyChanged, AddressOf OnStageProviderPropertyChanged
        If _stage IsNot Nothing Then RemoveHandler _stage.PropertyChanged, AddressOf OnStagePropertyChanged
        RemoveHandler Show.Instance.CueSelectionManager.PropertyChanged, AddressOf OnCueSelectionManagerPropertyChanged
        ' Tells OnControlLoaded that there is something to attach again.
        _handlersRemoved = True
        RaiseEvent Closing(Me, EventArgs.Empty)
    End Sub

    Private _handlersRemoved As Boolean = False
    ''' <summary>
    ''' Attaches again only what OnControlUnloaded removed, so the first Loaded adds nothing, and
    ''' catches up with stage and simulation changes made while the control was unloaded.
    ''' </summary>
    Private Sub OnControlLoaded()
        If Not _handlersRemoved Then Return
        _handlersRemoved = False
        AddHandler _stageProvider.PropertyChanged, AddressOf OnStageProviderPropertyChanged
        If _stage IsNot Nothing Then AddHandler _stage.PropertyChanged, AddressOf OnStagePropertyChanged
        AddHandler Show.Instance.CueSelectionManager.PropertyChanged, AddressOf OnCueSelectionManagerPropertyChanged
        ' The Stage setter ignores the same instance, so an unchanged stage is rebuilt directly to
        ' pick up size changes made while the control was unloaded. A different stage goes through
        ' the setter, which rebuilds and moves the stage handler.
        If _stage Is _stageProvider.Stage Then RebuildStage() Else Stage = _stageProvider.Stage
        CalculateGradientColors()
    End Sub

    ''' <summary>
    ''' Clears the event manager's registered 3D event sources and turns it off. Nothing in this
    ''' class turns it back on.
    ''' </summary>
    Public Sub ClearEventManager() Implements IEventManagerProvider.ClearEventManager
        _eventManager.ResetEventSources3D()
        _eventManager.IsEnabled = False

    End Sub
#End Region

#Region "INotifyPropertyChanged Members"

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Callers pass property names as plain strings, which must match the property names exactly
    ''' for bindings to update.
    ''' </summary>
    Public Sub NotifyPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))

    End Sub

#End Region

    Private Sub ResetCamera_Click()
        MoveCameraToHome()
    End Sub

End Class
End Namespace
