' Builds and drives the 3D visual for one backing Scenery. It turns the scenery's origin point,
' wagon orientation and track orientation into fixed transforms, adds dynamic transforms fed by a
' position provider, and chains all of them in one Transform3DGroup that the shape visual shares.
' The constructor must build the transforms first, then pick the motion type from WagonStyle, then
' build the shape, because each step reads state the step before it sets. After that,
' PropertyChanged events from the scenery are marshalled onto a dispatcher and routed to the
' matching update, and a WagonStyle change swaps the shape inside a container that callers hold
' through Visual.
Imports System.ComponentModel
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Ab3d
Imports Ab3d.Common
Imports Zenletix.SpikemarkCore

Public Class SceneryVisualController
    ''' <summary>
    ''' Current shape visual, replaced whenever the wagon style changes, so outside code should hold
    ''' Visual rather than this object's own visual.
    ''' </summary>
    Protected _sceneryVisual As ISceneryVisual
    ''' <summary>
    ''' Stable container whose child is the current shape, so callers can keep this reference across
    ''' shape rebuilds.
    ''' </summary>
    Private _visualGroup As New Media3D.ModelVisual3D

    Public ReadOnly Property Visual As Media3D.ModelVisual3D
        Get
            Return _visualGroup
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing here, so the base class never moves the scenery. An override supplies the
    ''' provider that UpdatePositionProviders assigns to X translation or Y rotation. It is first
    ''' read inside the base constructor, before a derived class's field initializers and
    ''' constructor body run.
    ''' </summary>
    Protected Overridable ReadOnly Property MainPositionProvider As ISingleAxisPositionProvider
        Get
            Return Nothing
        End Get
    End Property

#Region "Fields"
    ''' <summary>
    ''' Origin transforms come from the scenery's stored orientation and position and change only
    ''' when those properties change; each Quaternion field holds one per-axis factor of its
    ''' combined rotation.
    ''' </summary>
    Private _originRotateTransform As Media3D.RotateTransform3D
    Private _originRotationX As Media3D.Quaternion
    Private _originRotationY As Media3D.Quaternion
    Private _originRotationZ As Media3D.Quaternion
    Private _originRotationQuaternion As Media3D.QuaternionRotation3D
    Private _originRevolutionTransfrom As Media3D.RotateTransform3D
    Private _originRevolutionX As Media3D.Quaternion
    Private _originRevolutionY As Media3D.Quaternion
    Private _originRevolutionZ As Media3D.Quaternion
    Private _originRevolutionQuaternion As Media3D.QuaternionRotation3D
    Private _originTranslateTransform As Media3D.TranslateTransform3D

    ''' <summary>
    ''' Dynamic transforms hold the live motion written by UpdateDynamicTransforms and start
    ''' neutral.
    ''' </summary>
    Private _dynamicRotateTransform As Media3D.RotateTransform3D
    Private _dynamicRotationX As Media3D.Quaternion
    Private _dynamicRotationY As Media3D.Quaternion
    Private _dynamicRotationZ As Media3D.Quaternion
    Private _dynamicRotationQuaternion As Media3D.QuaternionRotation3D
    Private _dynamicRevolutionTransform As Media3D.RotateTransform3D
    Private _dynamicRevolutionX As Media3D.Quaternion
    Private _dynamicRevolutionY As Media3D.Quaternion
    Private _dynamicRevolutionZ As Media3D.Quaternion
    Private _dynamicRevolutionQuaternion As Media3D.QuaternionRotation3D
    Private _dynamicTranslateTransform As Media3D.TranslateTransform3D

    ''' <summary>
    ''' Single chain applied to the shape; WPF applies its children in insertion order.
    ''' </summary>
    Private _transformGroup As Media3D.Transform3DGroup

    Private _originPoint As Media3D.Point3D
    Private _originRotation As Media3D.Vector3D
    Private _originRevolution As Media3D.Vector3D
    ''' <summary>
    ''' Already multiplied by _scaleFromOriginalScenery.
    ''' </summary>
    Private _size As Media3D.Size3D

    Protected _currentMotionType As MotionType
    Protected _currentAxis As Axis
    Protected _currentWagonType As WagonType
    ''' <summary>
    ''' Applies to the wagon sizes only; origin positions and angles are used as stored.
    ''' </summary>
    Private _scaleFromOriginalScenery As Double
    Private _backingScenery As Scenery

    ''' <summary>
    ''' After UpdatePositionProviders, at most one of these is non-null, matching the motion type.
    ''' </summary>
    Protected _translateXAxisProvider As ISingleAxisPositionProvider
    Protected _rotateYAxisProvider As ISingleAxisPositionProvider

#End Region 'Fields


#Region "Constructors & Initializers"

    Sub New(ByVal backingScenery As Scenery, Optional ByVal scaleFromScenery As Double = 1.0)
        _backingScenery = backingScenery
        _scaleFromOriginalScenery = scaleFromScenery
        ' InitializeTransforms must run before UpdateMotionType, because that call ends in
        ' UpdateDynamicTransforms, which writes to the dynamic transforms. ConstructSceneryVisual
        ' needs _size, _transformGroup and _currentWagonType from the two earlier calls.
        InitializeTransforms()
        UpdateMotionType(_backingScenery.WagonStyle)

        AddHandler _backingScenery.PropertyChanged, AddressOf OnSceneryPropertyChanged

        ConstructSceneryVisual()
    End Sub

    ''' <summary>
    ''' Rebuilds the shape from _currentWagonType and detaches the old shape first, so the container
    ''' never holds two. Every shape gets _transformGroup, so motion carries over. For a wagon type
    ''' outside the three cases, _sceneryVisual stays as it was and the old visual is added back.
    ''' </summary>
    Protected Overridable Sub ConstructSceneryVisual()
        If _sceneryVisual IsNot Nothing Then
            _visualGroup.Children.Remove(_sceneryVisual.Visual)
        End If

        Select Case _currentWagonType
            Case WagonType.winch
                ' Shapes receive _size, already scaled; later size edits go through SetWidth,
                ' SetHeight and SetLength instead of a rebuild.
                _sceneryVisual = New RectangleScenery(_size, _transformGroup, 1)
            Case WagonType.turntable
                _sceneryVisual = New CylinderScenery(_size, _transformGroup, 1)
            Case WagonType.Periaktos
                ' The side count is read once here; later changes arrive through
                ' UpdateScenerySides.
                _sceneryVisual = New CylinderScenery(_size, _transformGroup, _backingScenery.PeriaktosSides, 1)
        End Select
        _visualGroup.Children.Add(_sceneryVisual.Visual)
    End Sub

    ''' <summary>
    ''' Turntable and periaktos spin about Y and winch slides along X. Any other type keeps the
    ''' previous motion and axis but still refreshes the providers.
    ''' </summary>
    Private Sub UpdateMotionType(wagonType As WagonType)
        _currentWagonType = wagonType

        Select Case wagonType
            Case WagonType.turntable
                _currentMotionType = MotionType.Rotational
                _currentAxis = Axis.Y

            Case WagonType.Periaktos
                _currentMotionType = MotionType.Rotational
                _currentAxis = Axis.Y

            Case WagonType.winch
                _currentMotionType = MotionType.Linear
                _currentAxis = Axis.X
        End Select

        UpdatePositionProviders()
    End Sub

    ''' <summary>
    ''' Gives the main provider to one axis, clears the other and then reapplies motion. For
    ''' example, switching from winch to turntable drops any leftover X offset back to 0.
    ''' </summary>
    Protected Sub UpdatePositionProviders()
        Select Case _currentMotionType
            Case MotionType.Linear
                _rotateYAxisProvider = Nothing
                _translateXAxisProvider = MainPositionProvider
            Case MotionType.Rotational
                _rotateYAxisProvider = MainPositionProvider
                _translateXAxisProvider = Nothing
        End Select

        UpdateDynamicTransforms()
    End Sub

    ''' <summary>
    '''     Initializes all the transforms, run in the constructor
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitializeTransforms()
        ' Only the size is scaled. For example, sizes 2, 3 and 4 with scale 0.5 give 1, 1.5 and 2,
        ' while the origin point stays as stored.
        _originPoint = New Media3D.Point3D(_backingScenery.WagonOriginX,
                                           _backingScenery.WagonOriginY,
                                           _backingScenery.WagonOriginZ)
        _originRotation = New Media3D.Vector3D(_backingScenery.WagonOrientationX,
                                               _backingScenery.WagonOrientationY,
                                               _backingScenery.WagonOrientationZ)
        _originRevolution = New Media3D.Vector3D(_backingScenery.TrackOrientationX,
                                                 _backingScenery.TrackOrientationY,
                                                 _backingScenery.TrackOrientationZ)
        _size = New Media3D.Size3D(_backingScenery.WagonSizeX * _scaleFromOriginalScenery,
                                   _backingScenery.WagonSizeY * _scaleFromOriginalScenery,
                                   _backingScenery.WagonSizeZ * _scaleFromOriginalScenery)

        InitializeOriginTransforms()
        InitializeDynamicTransforms()

        '' Troublesome, likely due to the linking issue between quaternion and rotateTransform - quaternion must be fed in between rotate transform
        _transformGroup = New Media3D.Transform3DGroup()
        '' Rotate transform preparation
        _transformGroup.Children.Add(_originRotateTransform)
        ' Resulting order is wagon orientation, dynamic spin, dynamic revolution, dynamic slide,
        ' track orientation, then origin offset. The slide comes before the track rotation, so a
        ' winch moves along X turned by the track orientation. Spinning happens about the wagon's
        ' own centre before the wagon is placed at the origin point.
        _transformGroup.Children.Add(_dynamicRotateTransform)
        _transformGroup.Children.Add(_dynamicRevolutionTransform)
        _transformGroup.Children.Add(_dynamicTranslateTransform)
        '' Translate transform preparation
        _transformGroup.Children.Add(_originRevolutionTransfrom)
        _transformGroup.Children.Add(_originTranslateTransform)
    End Sub

    ''' <summary>
    '''     Initializes all the static positioning transforms used to set up the scene
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitializeOriginTransforms()
        '' === CONSTRUCT Rotate Transform ===
        _originRotateTransform = New Media3D.RotateTransform3D
        ' Orientation values are degrees, as WPF's Quaternion(axis, angle) constructor expects.
        UpdateOriginRotateTransform(_originRotation)

        _originRevolutionTransfrom = New Media3D.RotateTransform3D
        UpdateOriginRevolutionTransform(_originRevolution)

        '' === CONSTRUCT Translate Transform ===
        _originTranslateTransform = New Media3D.TranslateTransform3D(_originPoint)
        UpdateOriginTranslateTransform(_originPoint)
    End Sub

    ''' <summary>
    '''     Initializes the transforms that deal with all the dynamic motions
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitializeDynamicTransforms()
        _dynamicRotateTransform = New Media3D.RotateTransform3D
        ' Zero-degree quaternions are identity rotations, so these factors start with no effect.
        _dynamicRotationX = New Media3D.Quaternion(Constants.XAxis, 0)
        _dynamicRotationY = New Media3D.Quaternion(Constants.YAxis, 0)
        _dynamicRotationZ = New Media3D.Quaternion(Constants.ZAxis, 0)
        _dynamicRotationQuaternion = New Media3D.QuaternionRotation3D(_dynamicRotationZ*_dynamicRotationX*_dynamicRevolutionY)
        _dynamicRotateTransform.Rotation = _dynamicRotationQuaternion

        _dynamicRevolutionTransform = New Media3D.RotateTransform3D
        _dynamicRevolutionX = New Media3D.Quaternion(Constants.XAxis, 0)
        _dynamicRevolutionY = New Media3D.Quaternion(Constants.YAxis, 0)
        _dynamicRevolutionZ = New Media3D.Quaternion(Constants.ZAxis, 0)
        _dynamicRevolutionQuaternion = New Media3D.QuaternionRotation3D(_dynamicRevolutionZ*_dynamicRevolutionX*_dynamicRevolutionY)
        _dynamicRevolutionTransform.Rotation = _dynamicRevolutionQuaternion

        _dynamicTranslateTransform = New Media3D.TranslateTransform3D(New Media3D.Point3D(0, 0, 0))

    End Sub
#End Region 'Constructors & Initializers

#Region "Update Transforms"

    ''' <summary>
    '''     Used to initialize the static rotation
    ''' </summary>
    ''' <param name="vec3">Vector3D detailing angle -> XYZ
    ''' </param>
    ''' <remarks>Should get a Vector3D with values specified in degrees
    '''     NOTE - possibly need to double check rotation order - see Quaternion Rotation order and Rotation Composition (http://mathworld.wolfram.com/Quaternion.html)
    '''     w = sin(theta/2)cos(phi/2)cos(psi/2) - sin(theta/2)sin(phi/2)sin(psi/2)
    '''     x = sin(theta/2)cos(phi/2)sin(psi/2) + sin(theta/2)sin(phi/2)cos(psi/2)
    '''     y = sin(theta/2)cos(phi/2)cos(psi/2) - cos(theta/2)sinb(phi/2)sin(psi/2)
    '''     z = cos(theta/2)sin(phi/2)cos(psi/2) + sin(theta/2)cos(phi/2)sin(psi/2)
    '''     Construct quaternion against unit vector for each axis
    '''     E.g. if rotate on Y, vector 3D (0,1,0)
    '''</remarks>
    Private Sub UpdateOriginRotateTransform(ByVal vec3 As Media3D.Vector3D)
        _originRotationX = New Media3D.Quaternion(Constants.XAxis, vec3.X)
        _originRotationY = New Media3D.Quaternion(Constants.YAxis, vec3.Y)
        _originRotationZ = New Media3D.Quaternion(Constants.ZAxis, vec3.Z)
        ' The three per-axis quaternions are multiplied Z*X*Y into one rotation. For example,
        ' orientation (0, 90, 0) makes the X and Z factors identity, leaving a 90-degree turn
        ' about Y. A new QuaternionRotation3D is assigned rather than the old one being edited.
        _originRotationQuaternion = New Media3D.QuaternionRotation3D(_originRotationZ*_originRotationX*_originRotationY)
        _originRotateTransform.Rotation = _originRotationQuaternion
    End Sub

    ''' <summary>
    ''' Same construction as UpdateOriginRotateTransform, applied to the track orientation; this
    ''' transform sits after the dynamic slide in the group, so it steers the slide direction.
    ''' </summary>
    Private Sub UpdateOriginRevolutionTransform(ByVal vec3 As Media3D.Vector3D)
        _originRevolutionX = New Media3D.Quaternion(Constants.XAxis, vec3.X)
        _originRevolutionY = New Media3D.Quaternion(Constants.YAxis, vec3.Y)
        _originRevolutionZ = New Media3D.Quaternion(Constants.ZAxis, vec3.Z)
        _originRevolutionQuaternion = New Media3D.QuaternionRotation3D(_originRevolutionZ*_originRevolutionX*_originRevolutionY)
        _originRevolutionTransfrom.Rotation = _originRevolutionQuaternion
    End Sub

    ''' <summary>
    ''' Writes offsets in place on the existing transform, so the group keeps the same child object.
    ''' </summary>
    Private Sub UpdateOriginTranslateTransform(ByVal point As Media3D.Point3D)
        _originTranslateTransform.OffsetX = point.X
        _originTranslateTransform.OffsetY = point.Y
        _originTranslateTransform.OffsetZ = point.Z
    End Sub

    ''' <summary>
    ''' Asks the providers for current values and pushes them onto the shared transforms; with no
    ''' provider the X offset is 0 and the Y rotation is identity. Only the provider's OffsetX is
    ''' copied, so any Y or Z offset it writes to the scratch transform is dropped.
    ''' </summary>
    Protected Sub UpdateDynamicTransforms()
        Dim translateX As New Media3D.TranslateTransform3D
        If _translateXAxisProvider IsNot Nothing Then
            _translateXAxisProvider.UpdateTranslationX(translateX)
        Else
            translateX.OffsetX = 0
        End If

        Dim rotationY As New Media3D.QuaternionRotation3D
        If _rotateYAxisProvider IsNot Nothing Then
            ' Only Y comes from the provider; the stored X and Z factors are reused and stay
            ' identity unless changed elsewhere.
            _dynamicRotationY = _rotateYAxisProvider.GenerateRotationY()
        Else
            _dynamicRotationY = New Media3D.Quaternion(Constants.YAxis, 0)
        End If
        rotationY.Quaternion = _dynamicRotationZ*_dynamicRotationX*_dynamicRotationY

        ' The writes are marshalled to the dispatcher's thread. Invoke blocks until they finish
        ' and runs them directly when the caller is already on that thread.
        GetADispatcher.Invoke(Sub()
            _dynamicTranslateTransform.OffsetX = translateX.OffsetX
            _dynamicRotateTransform.Rotation = rotationY
        End Sub)
    End Sub

    ''' <summary>
    ''' Ignored unless the wagon is a periaktos. CInt rounds to the nearest whole number with ties
    ''' going to even, so 3.5 gives 4 and 2.5 gives 2.
    ''' </summary>
    Private Sub UpdateScenerySides(periaktosSides As Double)
        If _currentWagonType = WagonType.Periaktos Then
            _sceneryVisual.SetScenerySides(CInt(periaktosSides))
        End If
    End Sub
#End Region 'Update Transforms


    ''' <summary>
    '''     Updates the size of the scenery based upon the Scenery source
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateSizeFromSource()
        If Not _size = Nothing Then
            _size = New Media3D.Size3D(0, 0, 0)
        End If
        ' Each dimension is the scenery size times the scale; unlike the WagonSize handlers, this
        ' does not push the new size to _sceneryVisual.
        _size.X = _backingScenery.WagonSizeX * _scaleFromOriginalScenery
        _size.Y = _backingScenery.WagonSizeY * _scaleFromOriginalScenery
        _size.Z = _backingScenery.WagonSizeZ * _scaleFromOriginalScenery
    End Sub

    ''' <summary>
    ''' All handling runs on the dispatcher. An orientation or origin change rebuilds the whole
    ''' vector, so a change to one component reads all three current values. A size change updates
    ''' only its own dimension; for example, WagonSizeY 3 with scale 0.5 sets height 1.5. Unlisted
    ''' property names are ignored.
    ''' </summary>
    Private Sub OnSceneryPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        GetADispatcher.Invoke(Sub()
            If e.PropertyName = "WagonOrientationX" Or e.PropertyName = "WagonOrientationY" Or e.PropertyName = "WagonOrientationZ" Then
                UpdateOriginRotateTransform(New Media3D.Vector3D(_backingScenery.WagonOrientationX,
                                                                 _backingScenery.WagonOrientationY,
                                                                 _backingScenery.WagonOrientationZ))
            ElseIf e.PropertyName = "TrackOrientationX" Or e.PropertyName = "TrackOrientationY" Or e.PropertyName = "TrackOrientationZ" Then
                UpdateOriginRevolutionTransform(New Media3D.Vector3D(_backingScenery.TrackOrientationX,
                                                                     _backingScenery.TrackOrientationY,
                                                                     _backingScenery.TrackOrientationZ))
            ElseIf e.PropertyName = "WagonOriginX" Or e.PropertyName = "WagonOriginY" Or e.PropertyName = "WagonOriginZ" Then
                UpdateOriginTranslateTransform(New Media3D.Point3D(_backingScenery.WagonOriginX, _backingScenery.WagonOriginY, _backingScenery.WagonOriginZ))
            ElseIf e.PropertyName = "WagonSizeX" Then
                _size.X = _backingScenery.WagonSizeX * _scaleFromOriginalScenery
                _sceneryVisual.SetWidth(_size.X)
            ElseIf e.PropertyName = "WagonSizeY" Then
                _size.Y = _backingScenery.WagonSizeY * _scaleFromOriginalScenery
                _sceneryVisual.SetHeight(_size.Y)
            ElseIf e.PropertyName = "WagonSizeZ" Then
                _size.Z = _backingScenery.WagonSizeZ * _scaleFromOriginalScenery
                _sceneryVisual.SetLength(_size.Z)
            ElseIf e.PropertyName = "WagonStyle" Then
                ' UpdateMotionType must run first because it sets _currentWagonType, which
                ' ConstructSceneryVisual switches on.
                UpdateMotionType(_backingScenery.WagonStyle)
                ConstructSceneryVisual()
            ElseIf e.PropertyName = "PeriaktosSides" Then
                UpdateScenerySides(_backingScenery.PeriaktosSides)
            End If
        End Sub)
    End Sub

    ''' <summary>
    ''' Prefers the application's dispatcher; without an application object, falls back to the
    ''' calling thread's dispatcher, which is created if the thread has none.
    ''' </summary>
    Public Shared Function GetADispatcher() As System.Windows.Threading.Dispatcher
        If My.Application Is Nothing = False Then
            Return My.Application.Dispatcher
        Else
            Return System.Windows.Threading.Dispatcher.CurrentDispatcher
        End If
    End Function
End Class
