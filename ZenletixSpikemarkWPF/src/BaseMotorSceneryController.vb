Imports System.ComponentModel
Imports Ab3d.Common
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.Converters
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports System.Windows.Media.Media3D
Imports System.Windows.Threading

''' <summary>
''' Base Interface for a 3D trackingXAxis Controller. Allows us to support multiple types of scenery.
''' </summary>
''' <remarks></remarks>
Public MustInherit Class BaseMotorSceneryController
    Implements INotifyPropertyChanged


#Region "Instantiated controls and windows"

    ''' <summary>
    ''' Utility to convert motor positions to offsets we can apply directly to the 3D scenery.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared OffsetConverter As New MotorPositionToOffsetConverter

    Public Shared LimitOffsetConverter As New MotorLimitsToLimitOffsetConverter

    Public Shared AngleConverter As New MotorPositionToTurntableRotationConverter

#End Region


#Region "Private variables"

    ''' <summary>
    ''' The Motor the controller is created for.
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly _backingMotor As Zenletix.SpikemarkCore.Motor

    Private ReadOnly _backingMotorVM As MotorVM

    ''' <summary>
    ''' Structure containing ground scale, POI position and X axis telescope position.
    ''' </summary>
    ''' <remarks></remarks>
    Protected _scenery As SceneryViewModel

    ''' <summary>
    ''' TranslateTransform3D is one of the many transforms that we apply to the scenery.
    ''' </summary>
    ''' <remarks></remarks>
    Private _translateTransform As TranslateTransform3D


#Region "Position and Rotation Axis Providers"

    Private _translationXAxisProvider As ISingleAxisPositionProvider
    Private _translationYAxisProvider As ISingleAxisPositionProvider
    Private _translationZAxisProvider As ISingleAxisPositionProvider

    Private _rotationXAxisProvider As ISingleAxisPositionProvider
    Private _rotationYAxisProvider As ISingleAxisPositionProvider
    Private _rotationZAxisProvider As ISingleAxisPositionProvider

    Private _motorPositionProvider As ISingleAxisPositionProvider

#End Region

    Private _revolutionTransformModifier As RotateTransformModifier

    ''' <summary>
    ''' RotateTransforms3D is one of the many transforms that we apply to the scenery.
    ''' </summary>
    ''' <remarks></remarks>
    Private _rotateTransform As RotateTransform3D

#Region "Transform Quaternions"

    ''' <summary>
    ''' The individual components of the final transform quaternion.
    ''' </summary>
    ''' <remarks></remarks>
    Private _rotationXQuaternion As Quaternion
    Private _rotationYQuaternion As Quaternion
    Private _rotationZQuaternion As Quaternion

    ''' <summary>
    ''' The final transform Quaternion applied to the telescope scenery.
    ''' </summary>
    ''' <remarks></remarks>
    Private _rotationQuaternion As QuaternionRotation3D

#End Region

#Region "Origin Transforms"

    ''' <summary>
    ''' TranslateTransform3D to center the scenery in the screen centre.
    ''' </summary>
    ''' <remarks></remarks>
    Private _originTranslateTransform As TranslateTransform3D

    ''' <summary>
    ''' RotateTransform3D(s) to orient the scenery to a neutral POI; with Zero offsets in X or Y axis orientation e y and r.
    ''' </summary>
    ''' <remarks></remarks>
    Private _originRotateXTransform As RotateTransform3D
    Private _originRotationX As AxisAngleRotation3D

    Private _originRotateYTransform As RotateTransform3D
    Private _originRotationY As AxisAngleRotation3D

    Private _originRotateZTransform As RotateTransform3D
    Private _originRotationZ As AxisAngleRotation3D

    ''' <summary>
    ''' Transform3DGroup to group all origin orientation transforms together.
    ''' </summary>
    ''' <remarks></remarks>
    Private _originTransformGroup As Transform3DGroup

#End Region

    ''' <summary>
    ''' Transform3D grouping all transforms that modify the scenery according to the latest POI offsets.
    ''' </summary>
    ''' <remarks></remarks>
    Private _transformGroup As Transform3DGroup


#Region "Exact Axes and Motors"

    ''' <summary>
    ''' ModelVisual3D containing the X Axis of the telescope track
    ''' </summary>
    ''' <remarks></remarks>
    Private _TrackVisual As ModelVisual3D


    ''' <summary>
    ''' Rotation quaternions that will later be concatenated and applied in correct signature order.
    ''' </summary>
    ''' <remarks></remarks>
    Private _trackXAxisRotation As Quaternion
    Private _trackYAxisRotation As Quaternion
    Private _trackZAxisRotation As Quaternion

    ''' <summary>
    ''' Transform3D grouping all transforms that modify the exact axes meshes.
    ''' </summary>
    ''' <remarks></remarks>
    Protected _trackAxisRotationTransform As RotateTransform3D
    Private _trackAxisTransform As Transform3DGroup
    Protected _trackAxesRotation As QuaternionRotation3D

#End Region

    ''' <summary>
    ''' Nothing until InitializeTrackVisual runs.
    ''' </summary>
    Protected _trackAxisController As TrackAxisController

    ''' <summary>
    ''' To store the scenery.
    ''' </summary>
    ''' <remarks></remarks>
    Protected _visualGroup As New ModelVisual3D

    ''' <summary>
    ''' Scenery size and origin
    ''' </summary>
    ''' <remarks></remarks>
    Protected _size As Size3D
    Protected _originPoint As Point3D


#Region "Motion Type Updaters"
    Protected _currentMotionType As MotionType
    Protected _currentAxis As Axis


#End Region

#End Region

#Region "Public Properties"

    Public ReadOnly Property BackingMotor As Motor
        Get
            Return _backingMotor
        End Get
    End Property

    Public ReadOnly Property BackingMotorVM As MotorVM
        Get
            Return _backingMotorVM
        End Get
    End Property

    ''' <summary>
    ''' These setters compare by reference and notify only when a different instance is assigned.
    ''' Changing offsets or angles on the current instance raises nothing here.
    ''' </summary>
    Public Property TranslateTransform As TranslateTransform3D
        Get
            Return _translateTransform
        End Get
        Set(ByVal value As TranslateTransform3D)
            If Not value Is _translateTransform Then
                _translateTransform = value
                NotifyPropertyChanged("TranslateTransform")
            End If
        End Set
    End Property

    Public Property RotateTransform As RotateTransform3D
        Get
            Return _rotateTransform
        End Get
        Set(ByVal value As RotateTransform3D)
            If Not value Is _rotateTransform Then
                _rotateTransform = value
                NotifyPropertyChanged("RotateTransform")
            End If
        End Set
    End Property

    Public Property OriginTranslateTransform As TranslateTransform3D
        Get
            Return _originTranslateTransform
        End Get
        Set(ByVal value As TranslateTransform3D)
            If Not value Is _originTranslateTransform Then
                _originTranslateTransform = value
                NotifyPropertyChanged("OriginTranslateTransform")
            End If
        End Set
    End Property

    Public Property OriginRotateXTransform As RotateTransform3D
        Get
            Return _originRotateXTransform
        End Get
        Set(ByVal value As RotateTransform3D)
            If Not value Is _originRotateXTransform Then
                _originRotateXTransform = value
                NotifyPropertyChanged("OriginRotateXTransform")
            End If
        End Set
    End Property

    Public Property OriginRotateYTransform As RotateTransform3D
        Get
            Return _originRotateYTransform
        End Get
        Set(ByVal value As RotateTransform3D)
            If Not value Is _originRotateYTransform Then
                _originRotateYTransform = value
                NotifyPropertyChanged("OriginRotateYTransform")
            End If
        End Set
    End Property

    Public Property OriginRotateZTransform As RotateTransform3D
        Get
            Return _originRotateZTransform
        End Get
        Set(ByVal value As RotateTransform3D)
            If Not value Is _originRotateZTransform Then
                _originRotateZTransform = value
                NotifyPropertyChanged("OriginRotateZTransform")
            End If
        End Set
    End Property

    Public Property OriginTransformGroup As Transform3DGroup
        Get
            Return _originTransformGroup
        End Get
        Set(ByVal value As Transform3DGroup)
            If Not value Is _originTransformGroup Then
                _originTransformGroup = value
                NotifyPropertyChanged("OriginTransformGroup")
            End If
        End Set
    End Property

    Public Property TransformGroup As Transform3DGroup
        Get
            Return _transformGroup
        End Get
        Set(ByVal value As Transform3DGroup)
            If Not value Is _transformGroup Then
                _transformGroup = value
                NotifyPropertyChanged("TransformGroup")
            End If
        End Set
    End Property

    Public Property TrackVisual As ModelVisual3D
        Get
            Return _TrackVisual
        End Get
        Set(ByVal value As ModelVisual3D)
            ' Unlike the other properties, this setter raises no PropertyChanged.
            _TrackVisual = value
        End Set
    End Property

    Public ReadOnly Property VisualGroup As ModelVisual3D
        Get
            Return _visualGroup
        End Get
    End Property

#End Region

#Region "Events"

    'an event raised when a property in the class has been changed
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

    Public Sub New(MotorVM As MotorVM)

        _backingMotorVM = MotorVM

        AddHandler _backingMotorVM.PropertyChanged, AddressOf OnMotorVMPropertyChanged
        AddHandler _backingMotorVM.Scenery.PropertyChanged, AddressOf OnMotorSceneryChanged
        _backingMotor = _backingMotorVM.BackingMotor
        AddHandler _backingMotor.PropertyChanged, AddressOf OnMotorPropertyChanged

        _scenery = _backingMotorVM.Scenery

        UpdateMotionType(_scenery.WagonStyle)

        ' Order is required here. UpdateMotionType must precede InitializeTrackVisual because the
        ' controller is built with _currentMotionType. InitializeTransforms must precede
        ' CreateTransformProviders, which reads _trackAxesRotation, and InitializeTrackVisual,
        ' which reuses the track rotation and origin transforms.
        InitializeTransforms()
        CreateTransformProviders()

        InitializeTrackVisual()

    End Sub


    Private Sub InitializeTrackVisual()

        _trackAxisTransform = New Transform3DGroup

        ' These are the same transform instances used in TransformGroup, so a later track
        ' orientation or origin change moves the track and the scenery together. The wagon
        ' orientation transforms are left out, so wagon tilt affects only the scenery. Both fields
        ' are created in InitializeTransforms, which must run first.
        _trackAxisTransform.Children.Add(_trackAxisRotationTransform)
        _trackAxisTransform.Children.Add(OriginTranslateTransform)

        ' Brackets are needed because Dim is a keyword. This is the same wagon size that
        ' InitializeTransforms stores in _size.
        Dim [dim] As New Size3D(BackingMotorVM.Scenery.WagonSizeX, BackingMotorVM.Scenery.WagonSizeY, BackingMotorVM.Scenery.WagonSizeZ)

        ' Invoke is synchronous, so TrackVisual has been set and added to VisualGroup by the time
        ' the constructor returns.
        GetADispatcher.Invoke(Sub()
                                  _trackAxisController = New TrackAxisController(BackingMotorVM, Axis.X, Me, _currentMotionType, [dim])
                                  _trackAxisController.UpdateTransform(_trackAxisTransform)
                                  TrackVisual = _trackAxisController.Visual
                                  VisualGroup.Children.Add(TrackVisual)
                              End Sub)

    End Sub


    Private Sub InitializeTransforms()

        'Initially set the scenery size.
        _originPoint = New Point3D(BackingMotorVM.Scenery.WagonOriginX, BackingMotorVM.Scenery.WagonOriginY, BackingMotorVM.Scenery.WagonOriginZ)

        _size = New Size3D(BackingMotorVM.Scenery.WagonSizeX, BackingMotorVM.Scenery.WagonSizeY, BackingMotorVM.Scenery.WagonSizeZ)

        'Initially set the Track orientation
        _trackXAxisRotation = New Quaternion(Ab3d.Common.Constants.XAxis, BackingMotorVM.Scenery.TrackOrientationX)
        _trackYAxisRotation = New Quaternion(Ab3d.Common.Constants.YAxis, BackingMotorVM.Scenery.TrackOrientationY)
        _trackZAxisRotation = New Quaternion(Ab3d.Common.Constants.ZAxis, BackingMotorVM.Scenery.TrackOrientationZ)

        _trackAxesRotation = New QuaternionRotation3D
        _trackAxisRotationTransform = New RotateTransform3D(_trackAxesRotation)
        ' This runs before CreateTransformProviders, so _revolutionTransformModifier is still
        ' Nothing here. The modifier is then seeded with the quaternion computed now.
        CalculateTrackAxesRotation()

        'We want to re-center the track based on the dimensions of the wagon.

        OriginTranslateTransform = New TranslateTransform3D
        OriginRotateXTransform = New RotateTransform3D
        OriginRotateYTransform = New RotateTransform3D
        OriginRotateZTransform = New RotateTransform3D

        OriginTransformGroup = New Transform3DGroup

        OriginTranslateTransform.OffsetX = _originPoint.X
        OriginTranslateTransform.OffsetY = _originPoint.Y
        OriginTranslateTransform.OffsetZ = _originPoint.Z


        _originRotationX = New AxisAngleRotation3D(New Vector3D(1, 0, 0), BackingMotorVM.Scenery.WagonOrientationX)
        _originRotationY = New AxisAngleRotation3D(New Vector3D(0, 1, 0), BackingMotorVM.Scenery.WagonOrientationY)
        _originRotationZ = New AxisAngleRotation3D(New Vector3D(0, 0, 1), BackingMotorVM.Scenery.WagonOrientationZ)

        OriginRotateXTransform.Rotation = _originRotationX
        OriginRotateYTransform.Rotation = _originRotationY
        OriginRotateZTransform.Rotation = _originRotationZ

        ' An angle of 0 gives the identity quaternion, so an axis with no provider contributes no
        ' rotation to the product.
        _rotationXQuaternion = New Quaternion(Ab3d.Common.Constants.XAxis, 0)
        _rotationYQuaternion = New Quaternion(Ab3d.Common.Constants.YAxis, 0)
        _rotationZQuaternion = New Quaternion(Ab3d.Common.Constants.ZAxis, 0)
        _rotationQuaternion = New QuaternionRotation3D

        TranslateTransform = New TranslateTransform3D
        RotateTransform = New RotateTransform3D(_rotationQuaternion)

        TransformGroup = New Transform3DGroup

        ' Order matters because a Transform3DGroup applies its children first to last. The scenery
        ' is tilted by its own wagon orientation, then moved by the motor (rotation, then
        ' translation) along the untilted track axes. The result is then turned by the track
        ' orientation and finally shifted to the wagon origin. Reordering would make motor travel
        ' follow the wagon tilt instead of the track.
        TransformGroup.Children.Add(OriginRotateXTransform)
        TransformGroup.Children.Add(OriginRotateYTransform)
        TransformGroup.Children.Add(OriginRotateZTransform)
        TransformGroup.Children.Add(RotateTransform)
        TransformGroup.Children.Add(TranslateTransform)
        TransformGroup.Children.Add(_trackAxisRotationTransform)
        TransformGroup.Children.Add(OriginTranslateTransform)

    End Sub

    ''' <summary>
    ''' The next thing we will do is to create the Value Providers that will supply input to our Position Providers.
    ''' </summary>
    Private Sub CreateTransformProviders()
        _motorPositionProvider = GetPositionProvider()

        _revolutionTransformModifier = New RotateTransformModifier(_trackAxesRotation.Quaternion)
        ' As in SwitchWagonType, the motion type set by UpdateMotionType picks what the motor
        ' position drives: the Y rotation of turntables and periaktoi, or the X translation of winches.
        If _currentMotionType = MotionType.Rotational Then
            _rotationYAxisProvider = _motorPositionProvider
        Else
            _translationXAxisProvider = _motorPositionProvider
        End If

    End Sub

#Region "Size and Rotate UI transforms in the 3D scenery."

    ''' <summary>
    ''' Recomputes the full motor offset and rotation from the providers on every call; no state
    ''' carries over from the previous update except through the providers.
    ''' </summary>
    Public Sub OnUpdate()
        UpdateTransforms()
    End Sub

    Private Sub UpdateTransforms()
        ' All offsets and the rotation are computed first, then the live transforms are written in
        ' a single dispatcher call. Only the live TranslateTransform and RotateTransform are part
        ' of TransformGroup; the temporaries are not.
        Dim tempTranslateTransform As New TranslateTransform3D
        UpdateDynamicTranslateX(tempTranslateTransform)
        UpdateDynamicTranslateY(tempTranslateTransform)
        UpdateDynamicTranslateZ(tempTranslateTransform)

        Dim tempRotationQuaternion As New QuaternionRotation3D
        tempRotationQuaternion.Quaternion = CalculateDynamicRotation()

        GetADispatcher.Invoke(Sub()
                                  TranslateTransform.OffsetX = tempTranslateTransform.OffsetX
                                  TranslateTransform.OffsetY = tempTranslateTransform.OffsetY
                                  TranslateTransform.OffsetZ = tempTranslateTransform.OffsetZ
                                  ' A new QuaternionRotation3D replaces Rotation on every update.
                                  ' After the first update, _rotationQuaternion is no longer what
                                  ' the group uses.
                                  RotateTransform.Rotation = tempRotationQuaternion
                              End Sub)

    End Sub

    Private Sub UpdateDynamicTranslateX(ByVal transform As TranslateTransform3D)
        ' A Nothing provider means this axis is not motor driven, and its offset is forced to 0
        ' rather than keeping a stale value.
        If _translationXAxisProvider Is Nothing Then
            transform.OffsetX = 0
        Else
            _translationXAxisProvider.UpdateTranslationX(transform)
        End If
    End Sub

    Private Sub UpdateDynamicTranslateY(ByVal transform As TranslateTransform3D)
        ' Nothing in this class assigns _translationYAxisProvider, and it is private, so Y offset
        ' is always 0.
        If _translationYAxisProvider Is Nothing Then
            transform.OffsetY = 0
        Else
            _translationYAxisProvider.UpdateTranslationY(transform)
        End If
    End Sub


    Private Sub UpdateDynamicTranslateZ(ByVal transform As TranslateTransform3D)
        ' Nothing in this class assigns _translationZAxisProvider, and it is private, so Z offset
        ' is always 0.
        If _translationZAxisProvider Is Nothing Then
            transform.OffsetZ = 0
        Else
            _translationZAxisProvider.UpdateTranslationZ(transform)
        End If
    End Sub

    Private Function CalculateDynamicRotation() As Quaternion
        UpdateRotationX()
        UpdateRotationY()
        UpdateRotationZ()

        ' Quaternion multiplication is not commutative, so swapping the factors changes the result
        ' once more than one axis is non-zero. With only the Y provider set, the X and Z factors
        ' are identity and the product equals the Y rotation.
        Return _rotationXQuaternion * _rotationYQuaternion * _rotationZQuaternion
    End Function

    Private Sub UpdateRotationX()
        If _rotationXAxisProvider Is Nothing Then
            _rotationXQuaternion = New Quaternion(Ab3d.Common.Constants.XAxis, 0)
        Else
            _rotationXQuaternion = _rotationXAxisProvider.GenerateRotationX()
        End If
    End Sub

    Private Sub UpdateRotationY()
        If _rotationYAxisProvider Is Nothing Then
            _rotationYQuaternion = New Quaternion(Ab3d.Common.Constants.YAxis, 0)
        Else
            _rotationYQuaternion = _rotationYAxisProvider.GenerateRotationY()
        End If
    End Sub

    Private Sub UpdateRotationZ()
        If _rotationZAxisProvider Is Nothing Then
            _rotationZQuaternion = New Quaternion(Ab3d.Common.Constants.ZAxis, 0)
        Else
            _rotationZQuaternion = _rotationZAxisProvider.GenerateRotationZ()
        End If
    End Sub

    Private Sub CalculateTrackAxesRotation()

        GetADispatcher.Invoke(Sub()

                                  ' Angles are in degrees. For example, TrackOrientationY = 90
                                  ' with X and Z at 0 gives a quarter turn about Y, because the
                                  ' other two factors are identity.
                                  _trackAxesRotation.Quaternion = _trackXAxisRotation * _trackYAxisRotation * _trackZAxisRotation

                                  ' The modifier is Nothing during construction, because
                                  ' CalculateTrackAxesRotation is first called from
                                  ' InitializeTransforms.
                                  If _revolutionTransformModifier IsNot Nothing Then

                                      ' Keeps the revolution modifier aligned with the current
                                      ' track orientation whenever any track angle changes.
                                      _revolutionTransformModifier.Rotation = _trackAxesRotation.Quaternion

                                  End If

                              End Sub)

    End Sub


#End Region

    Private Sub SwitchWagonType(type As WagonType)

        ' Must run before BuildSceneryVisuals, because Rebuild reads _currentMotionType and
        ' _currentAxis.
        UpdateMotionType(type)
        Select Case type

            Case WagonType.Turntable
                ' Turntable and periaktos both turn the scenery about Y from the motor position, and
                ' translation is switched off. Winch does the reverse, moving along X with no
                ' rotation.
                _translationXAxisProvider = Nothing
                _rotationYAxisProvider = _motorPositionProvider

            Case WagonType.periaktos
                _translationXAxisProvider = Nothing
                _rotationYAxisProvider = _motorPositionProvider

            Case WagonType.winch
                _translationXAxisProvider = _motorPositionProvider
                _rotationYAxisProvider = Nothing

        End Select

        ' This method is already reached inside Dispatcher.Invoke from OnMotorSceneryChanged. A
        ' nested Invoke on the dispatcher's own thread runs immediately.
        GetADispatcher.Invoke(Sub()
                                  BuildSceneryVisuals()
                              End Sub)

    End Sub

    Private Sub UpdateMotionType(type As WagonType)

        Select Case type

            Case WagonType.Turntable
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

    Protected Overridable Sub BuildSceneryVisuals()

        ' _trackAxisController is created in InitializeTrackVisual, so this must not run before
        ' the constructor finishes.
        _trackAxisController.Rebuild(_currentMotionType, _currentAxis)

    End Sub

#Region "Virtual functions."

    ''' <summary>
    ''' This will be overridden by inheritors, if we have child viewmodel containers for which we wish to observe collection changes
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overridable Sub OnMotorVMPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
    End Sub

    ''' <summary>
    ''' This will be overridden by inheritors, if we have a motor to observe.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overridable Sub OnMotorPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
    End Sub


    ''' <summary>
    ''' This will be overridden by inheritors
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub OnMotorSceneryChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' The whole handler runs on the dispatcher because it mutates transforms and visuals that
        ' are part of the 3D scene.
        GetADispatcher.Invoke(Sub()
                                  ' Names must match the scenery property names exactly; any other
                                  ' name is ignored.
                                  Select Case e.PropertyName
                                      Case "WagonSizeX"
                                          OnSceneryDimensionsChanged(Axis.X)
                                      Case "WagonSizeY"
                                          OnSceneryDimensionsChanged(Axis.Y)
                                      Case "WagonSizeZ"
                                          OnSceneryDimensionsChanged(Axis.Z)

                                      ' Origin and wagon orientation edits mutate existing
                                      ' transform objects in place, so no rebuild is needed. An
                                      ' origin change moves both track and scenery, because they
                                      ' share this transform.
                                      Case "WagonOriginX"
                                          ' The field is written directly, not through the
                                          ' property. The instance does not change, so no
                                          ' PropertyChanged is needed.
                                          _originTranslateTransform.OffsetX = BackingMotorVM.Scenery.WagonOriginX
                                      Case "WagonOriginY"
                                          _originTranslateTransform.OffsetY = BackingMotorVM.Scenery.WagonOriginY
                                      Case "WagonOriginZ"
                                          _originTranslateTransform.OffsetZ = BackingMotorVM.Scenery.WagonOriginZ
                                      Case "WagonOrientationX"
                                          _originRotationX.Angle = BackingMotorVM.Scenery.WagonOrientationX
                                      Case "WagonOrientationY"
                                          _originRotationY.Angle = BackingMotorVM.Scenery.WagonOrientationY
                                      Case "WagonOrientationZ"
                                          _originRotationZ.Angle = BackingMotorVM.Scenery.WagonOrientationZ

                                      Case "TrackOrientationX"
                                          OnSceneryOrientationChanged(Axis.X)
                                      Case "TrackOrientationY"
                                          OnSceneryOrientationChanged(Axis.Y)
                                      Case "TrackOrientationZ"
                                          OnSceneryOrientationChanged(Axis.Z)

                                      Case "WagonStyle"
                                          SwitchWagonType(BackingMotorVM.Scenery.WagonStyle)
                                      Case "PeriaktosSides"
                                          UpdateScenerySides(_scenery.PeriaktosSides)
                                      Case "WagonRotationClockwise"
                                          OnSceneryRotationDirectionChanged(_scenery.WagonRotationClockwise)
                                  End Select
                              End Sub)

    End Sub
    Protected MustOverride Function GetPositionProvider() As ISingleAxisPositionProvider
    Protected Overridable Sub OnSceneryDimensionsChanged(axisChanged As Axis)
        ' All three sizes are re-read, so a change on one axis is applied together with the
        ' current values of the other two.
        _trackAxisController.UpdateSceneryDimensions(New Size3D(BackingMotorVM.Scenery.WagonSizeX, BackingMotorVM.Scenery.WagonSizeY, BackingMotorVM.Scenery.WagonSizeZ))
    End Sub

    Protected MustOverride Sub UpdateScenerySides(sides As Integer)

    Protected Overridable Sub OnSceneryOrientationChanged(axisChanged As Axis)
        Select Case axisChanged
            Case Axis.X
                ' Only the changed axis is rebuilt; the other two keep their last values and are
                ' recombined below.
                _trackXAxisRotation = New Quaternion(Ab3d.Common.Constants.XAxis, BackingMotorVM.Scenery.TrackOrientationX)
            Case Axis.Y
                _trackYAxisRotation = New Quaternion(Ab3d.Common.Constants.YAxis, BackingMotorVM.Scenery.TrackOrientationY)
            Case Axis.Z
                _trackZAxisRotation = New Quaternion(Ab3d.Common.Constants.ZAxis, BackingMotorVM.Scenery.TrackOrientationZ)
        End Select

        CalculateTrackAxesRotation()
    End Sub

    ''' <summary>
    ''' This will be overridden by inheritors.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub OnSceneryRotationDirectionChanged(isClockwise As Boolean)

    End Sub



#End Region


    ''' <summary>
    ''' Method to raise the property changed event
    ''' </summary>
    ''' <param name="propertyName"></param>
    Public Sub NotifyPropertyChanged(ByVal propertyName As String)

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Shared Function GetADispatcher() As Dispatcher

        ' Gets a Dispatcher for any kind of call 
        If My.Application IsNot Nothing Then
            Return My.Application.Dispatcher

            ' no Application object (probably an AddIn hosted inside WinForms). The last option is to 
            ' Get a Dispatcher for the CurrentThread ... But this is a risk: if this code runs inside  
            ' the MainThread then the CurrentDispatcher should be the "correct one" for the UI, but this can lead to problems, for example
            ' if you call from a Console Application then no Dispatcher will be available....
        Else
            Return Dispatcher.CurrentDispatcher
        End If

    End Function



End Class
