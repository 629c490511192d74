' Builds a 3D track for one motor from its scenery view model and keeps it in step with later
' edits. The constructor reads the wagon origin, track orientation and wagon style, then builds a
' transform component and creates a TrackAxisController on the dispatcher, attaching its visual
' under Visual. Scenery PropertyChanged events are routed by property name: sizes go to the
' controller, origin and orientation go to the shared transform component, and a style change
' recomputes motion type and axis before the controller is rebuilt.
Imports System.ComponentModel
Imports System.Windows.Media.Media3D
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

''' <summary>
''' Composite class that uses a TrackAxisController and TransformComponent to create a visual track for a motor's movement.
''' Automatically updates the TrackAxisController when the motor's scenery is updated.
''' </summary>
Public Class BoundTrackAxisController

  ''' <summary>
  ''' Fixed container that callers put into a viewport; InitializeTrackVisual attaches the
  ''' TrackAxisController visual as its child.
  ''' </summary>
  Public ReadOnly Property Visual As New ModelVisual3D

  Dim _trackVisual As ModelVisual3D
  Dim _backingMotorVM As MotorVM
  Dim _backingScenery As ViewModels.SceneryViewModel
  ''' <summary>
  ''' Motion type and axis are always set together by UpdateMotionType and passed to the controller
  ''' both at creation and on Rebuild.
  ''' </summary>
  Dim _currentMotionType As MotionType
  Dim _currentAxis As Axis
  ''' <summary>
  ''' Cached origin and orientation, replaced as whole values from the scenery whenever any one
  ''' component changes, then pushed into _transform.
  ''' </summary>
  Dim _originPoint As Point3D
  Dim _originRotation As Vector3D

  Dim _transform As ITransformComponent

  Dim _trackAxisController As TrackAxisController

  Public Sub New(motorVM As MotorVM)
    ' Null is rejected with ArgumentException, so callers such as GoableVisualizerVM check for a
    ' missing MotorVM before constructing.
    If motorVM Is Nothing Then
      Throw New ArgumentException("MotorVM cannot be null.")
    End If
    _backingMotorVM = motorVM
    _backingScenery = motorVM.Scenery
    AddHandler _backingScenery.PropertyChanged, AddressOf OnMotorSceneryChanged

    _originPoint = New Point3D(_backingScenery.WagonOriginX, _backingScenery.WagonOriginY, _backingScenery.WagonOriginZ)
    _originRotation = New Vector3D(_backingScenery.TrackOrientationX, _backingScenery.TrackOrientationY, _backingScenery.TrackOrientationZ)

    ' Must run before InitializeTrackVisual, which passes _currentMotionType and _currentAxis to
    ' the controller; a style other than the three handled leaves both at their enum defaults.
    UpdateMotionType(_backingScenery.WagonStyle)

    ' The transform component must exist before InitializeTrackVisual, which hands its Transform
    ' to the controller.
    _transform = New TransformComponent(_originPoint, _originRotation, New Vector3D(0, 0, 0))

    InitializeTrackVisual()


  End Sub

  Private Sub InitializeTrackVisual()
    ' Invoke is synchronous, so the controller exists and is attached to Visual by the time the
    ' constructor returns.
    GetADispatcher().Invoke(Sub()
                              _trackAxisController = New TrackAxisController(_backingMotorVM, _currentAxis, Nothing, _currentMotionType, New Size3D(_backingMotorVM.Scenery.WagonSizeX, _backingMotorVM.Scenery.WagonSizeY, _backingMotorVM.Scenery.WagonSizeZ))
                              _trackAxisController.UpdateTransform(_transform.Transform)
                              Visual.Children.Add(_trackAxisController.Visual)
                            End Sub)
  End Sub

  ''' <summary>
  ''' Turntables and periaktoi rotate about Y. Winches move along X. Any other value leaves
  ''' the previous type and axis in place.
  ''' </summary>
  Private Sub UpdateMotionType(wagonType As WagonType)
    Select Case wagonType
      Case WagonType.turntable
        _currentMotionType = MotionType.Rotational
        _currentAxis = Axis.Y
      Case WagonType.periaktos
        _currentMotionType = MotionType.Rotational
        _currentAxis = Axis.Y
      Case WagonType.winch
        _currentMotionType = MotionType.Linear
        _currentAxis = Axis.X
    End Select
  End Sub

  Private Sub OnMotorSceneryChanged(sender As Object, e As PropertyChangedEventArgs)
    ' Each change is applied through a synchronous dispatcher call, so the handler returns only
    ' after the visual has been updated.
    GetADispatcher().Invoke(Sub()
                              Select Case e.PropertyName
            ' Note that the scenerydimensions selector will notify all three dimensions
                                Case NameOf(ViewModels.SceneryViewModel.WagonSizeX), NameOf(ViewModels.SceneryViewModel.WagonSizeY), NameOf(ViewModels.SceneryViewModel.WagonSizeZ)
                                  ' The size is rebuilt from all three current values, so each of
                                  ' the three notifications yields the same full size.
                                  _trackAxisController.UpdateSceneryDimensions(New Size3D(_backingMotorVM.Scenery.WagonSizeX, _backingMotorVM.Scenery.WagonSizeY, _backingMotorVM.Scenery.WagonSizeZ))
                                Case NameOf(ViewModels.SceneryViewModel.WagonOriginX), NameOf(ViewModels.SceneryViewModel.WagonOriginY), NameOf(ViewModels.SceneryViewModel.WagonOriginZ)
                                  ' UpdateTranslateTransform will refresh both the track and the model (scenery)
                                  _originPoint = New Point3D(_backingScenery.WagonOriginX, _backingScenery.WagonOriginY, _backingScenery.WagonOriginZ)
                                  _transform.UpdateTranslateTransform(_originPoint)
                                Case NameOf(ViewModels.SceneryViewModel.TrackOrientationX), NameOf(ViewModels.SceneryViewModel.TrackOrientationY), NameOf(ViewModels.SceneryViewModel.TrackOrientationZ)
                                  _originRotation = New Vector3D(_backingScenery.TrackOrientationX, _backingScenery.TrackOrientationY, _backingScenery.TrackOrientationZ)
                                  ' A change to any one orientation component rebuilds and
                                  ' reapplies the whole rotation vector.
                                  _transform.UpdateRotateTransform(_originRotation)
                                Case NameOf(ViewModels.SceneryViewModel.WagonStyle)
                                  ' Must precede Rebuild so it receives the new type and axis; an
                                  ' unhandled style rebuilds with the previous values.
                                  UpdateMotionType(_backingScenery.WagonStyle)
                                  _trackAxisController.Rebuild(_currentMotionType, _currentAxis)
                              End Select
                            End Sub)
  End Sub

  ''' <summary>
  ''' Prefers the application dispatcher; without one it falls back to the calling thread's
  ''' CurrentDispatcher, which WPF creates for that thread if none exists.
  ''' </summary>
  Overloads Shared Function GetADispatcher() As System.Windows.Threading.Dispatcher
    If My.Application IsNot Nothing Then
      Return My.Application.Dispatcher
    Else
      Return System.Windows.Threading.Dispatcher.CurrentDispatcher
    End If
  End Function


End Class
