' Builds and maintains the 3D track and spike controller for one motor axis: a straight track for
' linear motion, or a circular track sized from the scenery for rotational motion. The constructor
' subscribes to the motor, its current Position object and the scenery, then builds once. The
' public Rebuild, Switch and Update methods change the stored motion type, axis or dimensions and
' rebuild as needed. Property-change handlers push updates onto a dispatcher through Invoke. Both
' the track model and the spike controller's visual live as children of Visual, and each build
' swaps the old track out before adding the new one.
Imports Zenletix.SpikemarkCore
Imports System.ComponentModel
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports Zenletix.SpikemarkWPF.Visuals
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Windows.Threading
Public Class TrackAxisController
    Implements ISelectable

#Region "Fields"
    ''' <summary>
    ''' The root containing the visual representation of the Track.
    ''' </summary>
    Public ReadOnly Visual As New ModelVisual3D()

    ''' <summary>
    ''' Replaced only through UpdateTransform, which also applies it to Visual.
    ''' </summary>
    Public _transform As Media3D.Transform3D


    Protected _track As ITrackVisual ' The visual track in our 3D space
    Protected _trackRadius As Double ' Used to calculate how far from the center of the motor to place the visible track.

    Private Const TRACK_OFFSET = 0.375 ' Used to set some distance between the track and the largest dimension of the prop.

    Protected _currentAxisOrientation As Axis
    Protected _currentMotionType As MotionType

    Protected _motorVm As MotorVM
    Protected _motor As Motor
    Protected _sceneryDimensions As Vector3D
    Protected _maxSceneryDimension As Double ' This is kept track of as the maximum of the x/y/z dimensions and will be the deciding factor for radius size, linear lengths, etc.

    Protected _parentSelectable As ISelectable
    Protected _spikeController As SpikeController
#End Region
    ''' <summary>
    ''' Responsible for constructing the right track based on the motion that the axis is undergoing. This class will 
    ''' be in charge of telling the object representing the track how to rebuild.
    ''' </summary>
    Public Sub New(motorVm As MotorVM, axis As Axis, parentSelectable As ISelectable, motionType As MotionType, sceneryDims As Vector3D)
        ' The motor's Position must be non-null here, since the constructor subscribes to that
        ' Position object directly.
        _motorVm = motorVm
        _motor = _motorVm.BackingMotor
        _currentAxisOrientation = axis
        _currentMotionType = motionType
        _parentSelectable = parentSelectable
        _sceneryDimensions = sceneryDims

        AddHandler _motor.PropertyChanged, AddressOf OnMotorPropertyChanged
        AddHandler _motor.Position.PropertyChanged, AddressOf OnMotorPositionPropertyChanged
        AddHandler _motorVm.Scenery.PropertyChanged, AddressOf OnSceneryPropertyChanged


        ' Any track-position change made through the controller goes through this same build path.
        BuildTrack()
    End Sub

    ''' <summary>
    ''' Rebuilds even when nothing changed. The radius is pushed first so that a reused rotational
    ''' spike controller and the old circular track match the new axis.
    ''' </summary>
    Public Sub Rebuild(newMotionType As MotionType, newAxis As Axis)
        _currentMotionType = newMotionType
        _currentAxisOrientation = newAxis

        UpdateTrackRadius()
        BuildTrack()
    End Sub
    Public Sub SwitchMotionType(newMotionType As MotionType)
        ' No radius update is needed here, because a newly created rotational controller and
        ' circular track compute their radius themselves.
        If newMotionType <> _currentMotionType Then
            _currentMotionType = newMotionType
            BuildTrack()
        End If
    End Sub
    Public Sub SwitchAxisOrientation(newAxis As Axis)
        If newAxis <> _currentAxisOrientation Then
            _currentAxisOrientation = newAxis
            ' An existing rotational spike controller is reused, so it needs the new radius.
            UpdateTrackRadius()
            BuildTrack()
        End If
    End Sub
    Public Sub UpdateSceneryDimensions(newDims As Vector3D)
        ' The spike controller exists at this point only because the construction-time build
        ' created one for a Linear or Rotational motion type.
        If newDims <> _sceneryDimensions Then
            _sceneryDimensions = newDims
            _spikeController.UpdateSceneryDimensions(_sceneryDimensions)

            ' Linear tracks do not depend on scenery size, so only rotational tracks are resized
            ' and rebuilt.
            If _currentMotionType = MotionType.Rotational Then
                UpdateTrackRadius()
                BuildTrack()
            End If
        End If
    End Sub
    Public Sub UpdateTransform(newTransform As Transform3D)
        ' This is a reference comparison: passing the same instance again does nothing.
        If newTransform IsNot _transform Then
            _transform = newTransform
            Visual.Transform = _transform
        End If
    End Sub

#Region "Build Track"
    Private Sub BuildTrack()
        Select Case _currentMotionType
            Case MotionType.Linear
                BuildLinearTrackAlongAxis(_currentAxisOrientation)
                Exit Select
            Case MotionType.Rotational
                BuildRotationalTrackAboutAxis(_currentAxisOrientation)
                Exit Select
        End Select

        ' A new track comes with its own color, so the selection color is reapplied after every
        ' build.
        If IsSelected Then
            _track.UpdateColor(MotionColors.SelectedBrush)
        Else
            _track.UpdateColor(_defaultTrackColor)
        End If
    End Sub
    Private Sub BuildLinearTrackAlongAxis(ByVal newAxis As Axis)
        If _track IsNot Nothing Then Visual.Children.Remove(_track.Track) 'Ensure that old track is removed
        ' Linear limits are converted to feet. The track is created without its own transform, so
        ' its placement comes from Visual.Transform.
        _track = New StraightTrackVisual(MeasurementConverter.ConvertToFeet(_motor.Position.MinReverse, _motor.Position.Units), MeasurementConverter.ConvertToFeet(_motor.Position.MaxForward, _motor.Position.Units), Nothing)

        GenerateLinearSpikes()
        Visual.Children.Add(_track.Track)
    End Sub
    Private Sub BuildRotationalTrackAboutAxis(ByVal newAxis As Axis)
        If _track IsNot Nothing Then Visual.Children.Remove(_track.Track) 'Ensure that old track is removed
        ' Rotational limits are passed raw as angles, together with the scenery's rotation
        ' direction and a freshly computed radius.
        _track = New CircularTrackVisual(_motor.Position.MinReverse, _motor.Position.MaxForward, Nothing, _motorVm.Scenery.WagonRotationClockwise, CalculateTrackRadius())

        GenerateRotationalSpikes()
        Visual.Children.Add(_track.Track)
    End Sub
#End Region


    Private Sub GenerateLinearSpikes()
        ' An existing linear controller is kept as is. The check uses an exact type, so a
        ' controller of any other type is cleared, detached from Visual and replaced.
        If _spikeController Is Nothing OrElse _spikeController.GetType IsNot GetType(LinearAxisSpikeController) Then
            If _spikeController IsNot Nothing Then
                _spikeController.ClearSpikes()
                Visual.Children.Remove(_spikeController.Visual)
            End If
            _spikeController = New LinearAxisSpikeController(_motorVm.Spikes, _sceneryDimensions, _motor.Position)
            Visual.Children.Add(_spikeController.Visual)
        End If
    End Sub
    Private Sub GenerateRotationalSpikes()
        ' Same rule as the linear case. A new rotational controller receives the current direction
        ' and radius at creation.
        If _spikeController Is Nothing OrElse _spikeController.GetType IsNot GetType(RotationAxisSpikeController) Then
            If _spikeController IsNot Nothing Then
                _spikeController.ClearSpikes()
                Visual.Children.Remove(_spikeController.Visual)
            End If

            _spikeController = New RotationAxisSpikeController(_motorVm.Spikes, _sceneryDimensions, _motor.Position, _motorVm.Scenery.WagonRotationClockwise, CalculateTrackRadius())
            Visual.Children.Add(_spikeController.Visual)
        End If
    End Sub

#Region "Event Handlers"
    Private Sub UpdateMinimumLimit()
        Dim position As Double
        ' With a motion type other than Linear or Rotational, position stays 0 and the track start
        ' moves to 0.
        Select Case _currentMotionType
            Case MotionType.Linear
                position = MeasurementConverter.ConvertToFeet(_motor.Position.MinReverse, _motor.Position.Units)
                Exit Select
            Case MotionType.Rotational
                position = _motor.Position.MinReverse
                Exit Select
        End Select
        ' This assumes a track has already been built, which the constructor does.
        _track.StartPosition = position
    End Sub
    Private Sub UpdateMaximumLimit()
        Dim position As Double
        Select Case _currentMotionType
            Case MotionType.Linear
                position = MeasurementConverter.ConvertToFeet(_motor.Position.MaxForward, _motor.Position.Units)
                Exit Select
            Case MotionType.Rotational
                position = _motor.Position.MaxForward
                Exit Select
        End Select
        _track.EndPosition = position
    End Sub
    Private Sub UpdateTrackRadius()
        ' Only rotational pieces take the radius. A linear controller or straight track is left
        ' unchanged.
        _trackRadius = CalculateTrackRadius()

        If _spikeController IsNot Nothing Then
            Dim rot = TryCast(_spikeController, RotationAxisSpikeController)
            If rot IsNot Nothing Then rot.UpdateTrackRadius(_trackRadius)
        End If

        If _track IsNot Nothing Then
            Dim rotVis = TryCast(_track, CircularTrackVisual)
            If rotVis IsNot Nothing Then rotVis.SetRadius(_trackRadius)
        End If
    End Sub

    Private Sub OnMotorPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "Position" Then
            ' Invoke runs the update synchronously on the dispatcher's thread, so the 3D objects
            ' are only changed there and the handler returns after the update is done.
            If _spikeController IsNot Nothing Then GetADispatcher().Invoke(Sub() _spikeController.UpdateMotorPosition(_motor.Position))
        ElseIf e.PropertyName = "Spikes" Then
            If _spikeController IsNot Nothing Then GetADispatcher().Invoke(Sub() _spikeController.ChangeSpikeCollection(_motorVm.Spikes))
        End If
    End Sub
    Private Sub OnMotorPositionPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "MinReverse" Then
            GetADispatcher().Invoke(Sub() UpdateMinimumLimit())
        ElseIf e.PropertyName = "MaxForward" Then
            GetADispatcher().Invoke(Sub() UpdateMaximumLimit())
        ElseIf e.PropertyName = "Units" Then
            GetADispatcher().Invoke(Sub()
                                        UpdateMinimumLimit()
                                        UpdateMaximumLimit()
                                    End Sub)
        End If
    End Sub
    Private Sub OnSceneryPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Only rotational pieces depend on the direction. Each piece is updated only if it is
        ' currently the rotational kind.
        If e.PropertyName = "WagonRotationClockwise" Then
            If _spikeController IsNot Nothing Then
                Dim rot = TryCast(_spikeController, RotationAxisSpikeController)
                If rot IsNot Nothing Then GetADispatcher().Invoke(Sub() rot.UpdateClockwiseRotation(_motorVm.Scenery.WagonRotationClockwise))
            End If

            If _track IsNot Nothing Then
                Dim rotVis = TryCast(_track, CircularTrackVisual)
                If rotVis IsNot Nothing Then GetADispatcher().Invoke(Sub() rotVis.ToggleInvertedDirection(_motorVm.Scenery.WagonRotationClockwise))
            End If
        End If
    End Sub

#Region "Statics"
    Private Function CalculateTrackRadius() As Double
        Dim radius As Double
        ' The radius is half the larger of the two dimensions across the axis. Example: for axis Z
        ' with dimensions (4, 6, 2), the result is max(4, 6) / 2 + 0.375 = 3.375. Any other axis
        ' value gives just 0.375.
        Select Case _currentAxisOrientation
            Case Axis.X
                radius = Math.Max(_sceneryDimensions.Y, _sceneryDimensions.Z) / 2.0
                Exit Select
            Case Axis.Y
                radius = Math.Max(_sceneryDimensions.X, _sceneryDimensions.Z) / 2.0
                Exit Select
            Case Axis.Z
                radius = Math.Max(_sceneryDimensions.X, _sceneryDimensions.Y) / 2.0
                Exit Select
        End Select
        radius += TRACK_OFFSET

        Return radius
    End Function

    Public Shared Function GetADispatcher() As Dispatcher
        Dim result As Dispatcher
        ' The application dispatcher is used when available. Otherwise
        ' Dispatcher.CurrentDispatcher returns the calling thread's dispatcher, creating one if
        ' that thread has none.
        If My.Application IsNot Nothing Then
            result = My.Application.Dispatcher
        Else
            result = Dispatcher.CurrentDispatcher
        End If
        Return result
    End Function
#End Region

#End Region

#Region "Interface Implementations"
#Region "Interface: ISelectable"
    Public Property EventSource As Ab3d.DirectX.Utilities.BaseEventSource3D Implements ISelectable.EventSource
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Ab3d.DirectX.Utilities.BaseEventSource3D)
            Throw New NotImplementedException()
        End Set
    End Property

    ' IsSelected property.
    Public Property IsSelected As Boolean Implements ISelectable.IsSelected
        Get
            Return _isSelected
        End Get
        Set
            ' Only stores the flag. SelectVisual and UnselectVisual recolor the track, and
            ' BuildTrack reads the flag to pick the color of a newly built track.
            If Value <> _isSelected Then
                _isSelected = Value
            End If
        End Set
    End Property
    Private _isSelected As Boolean

    ' Select Method.
    Public Sub SelectVisual() Implements ISelectable.SelectVisual
        IsSelected = True
        ' _track must already exist, which holds after construction.
        _track.UpdateColor(MotionColors.SelectedBrush)
    End Sub

    ' UnSelect Method.
    Public Sub UnselectVisual() Implements ISelectable.UnselectVisual
        IsSelected = False
        _track.UpdateColor(_defaultTrackColor)
    End Sub

    ' Selection event.
    Public Event SelectionChanged As EventHandler(Of SelectionEventArgs) Implements ISelectable.SelectionChanged

    ' Initialize Method.
    Protected Shared _defaultTrackColor As Color = Colors.CornflowerBlue
    ''' <summary>
    ''' Wraps the track model that was current when InitializeSelectable ran; a later rebuild
    ''' creates a new model that this source does not cover.
    ''' </summary>
    Private _eventSource As Ab3d.DirectX.Utilities.VisualEventSource3D
    Public Sub InitializeSelectable() Implements ISelectable.InitializeSelectable
        _eventSource = New Ab3d.DirectX.Utilities.VisualEventSource3D(_track.Track)
        If (_parentSelectable IsNot Nothing) AndAlso (_parentSelectable.EventSource IsNot Nothing) Then
            ' Example: a parent source named "Wagon" gives "Wagon - Track". The name and custom
            ' data are copied only when the parent has an event source.
            _eventSource.Name = _parentSelectable.EventSource.Name & " - Track"
            _eventSource.CustomData = _parentSelectable.EventSource.CustomData
        End If
    End Sub
#End Region
#End Region


End Class
