' Combines a rotation, a second rotation called revolution, and a translation into one composite
' 3D transform, with each part held as its own WPF transform object inside a single
' Transform3DGroup. Initialize creates the three child objects and places them in the group. The
' Update methods then change those child objects in place, so anything holding Transform sees each
' update without a rebuild. The Update methods write into the children, so Initialize must have
' run before any of them is called.
Imports System.Windows.Media.Media3D
Imports Ab3d.Common

Public Class TransformComponent
    Implements ITransformComponent

#Region "Transform Variables"
    Protected _originRotateTransform As RotateTransform3D
    Protected _originRotationX As Quaternion
    Protected _originRotationY As Quaternion
    Protected _originRotationZ As Quaternion
    Protected _originRotationQuaternion As QuaternionRotation3D

    Protected _originRevolutionTransfrom As RotateTransform3D
    Protected _originRevolutionX As Quaternion
    Protected _originRevolutionY As Quaternion
    Protected _originRevolutionZ As Quaternion
    Protected _originRevolutionQuaternion As QuaternionRotation3D

    Protected _originTranslateTransform As TranslateTransform3D
    ''' <summary>
    ''' Returned by Transform. The same instance is kept when Initialize runs again, so existing
    ''' holders stay attached.
    ''' </summary>
    Protected _transformGroup As Transform3DGroup

    Public ReadOnly Property Transform() As Transform3D Implements ITransformComponent.Transform
        Get
            Return _transformGroup
        End Get
    End Property


#End Region 'Trasformations

#Region "Initialization"
    Sub New()
        Initialize()
    End Sub

    Sub New(origin As Point3D, rotation As Vector3D, revolution As Vector3D)
        If origin = Nothing Then
            origin = New Point3D(0, 0, 0)
        End If
        If rotation = Nothing Then
            rotation = New Vector3D(0, 0, 0)
        End If
        If revolution = Nothing Then
            revolution = New Vector3D(0, 0, 0)
        End If

        Initialize(origin, rotation, revolution)

    End Sub

    Protected Sub Initialize()
        ' Fresh child objects replace any earlier ones, and ConstructTransformGroup then swaps
        ' them into the existing group.
        _originRotateTransform = New RotateTransform3D()
        UpdateRotateTransform(New Vector3D(0, 0, 0))

        _originRevolutionTransfrom = New RotateTransform3D()
        UpdateRevolutionTransform(New Vector3D(0, 0, 0))

        _originTranslateTransform = New TranslateTransform3D()
        UpdateTranslateTransform(New Point3D(0, 0, 0))

        ConstructTransformGroup()

    End Sub

    Private Sub ITransformComponent_Initialize() Implements ITransformComponent.Initialize
        Initialize()
    End Sub

    Protected Sub ConstructTransformGroup()
        ' Reusing the group keeps the object returned by Transform valid after re-initialization;
        ' only its children are replaced.
        If _transformGroup Is Nothing Then
            _transformGroup = New Transform3DGroup()
        Else
            _transformGroup.Children.Clear()
        End If

        ' Children apply in list order: rotation, then revolution, then translation. Both
        ' rotations therefore turn about the origin before the offset moves the result.
        _transformGroup.Children.Add(_originRotateTransform)
        _transformGroup.Children.Add(_originRevolutionTransfrom)
        _transformGroup.Children.Add(_originTranslateTransform)
    End Sub

    Protected Sub Initialize(origin As Point3D, rotation As Vector3D, revolution As Vector3D)
        ' Runs first so the child objects exist before the Update calls below write into them.
        Initialize()
        UpdateTranslateTransform(origin)
        UpdateRotateTransform(rotation)
        UpdateRevolutionTransform(revolution)
    End Sub

    Public Sub UpdateTranslateTransform(point As Point3D) Implements ITransformComponent.UpdateTranslateTransform
        _originTranslateTransform.OffsetX = point.X
        _originTranslateTransform.OffsetY = point.Y
        _originTranslateTransform.OffsetZ = point.Z
    End Sub

    Public Sub UpdateRotateTransform(rotation As Vector3D) Implements ITransformComponent.UpdateRotateTransform
        ' WPF Quaternion takes angles in degrees. With rotation (0, 0, 90), the X and Y
        ' quaternions are identity and the result is a 90 degree turn about the Z axis.
        _originRotationX = New Quaternion(Constants.XAxis, rotation.X)
        _originRotationY = New Quaternion(Constants.YAxis, rotation.Y)
        _originRotationZ = New Quaternion(Constants.ZAxis, rotation.Z)
        ' In the quaternion product the rightmost factor acts first, so the Y turn is applied,
        ' then X, then Z.
        _originRotationQuaternion = New QuaternionRotation3D(_originRotationZ * _originRotationX * _originRotationY)    '4,2
        _originRotateTransform.Rotation = _originRotationQuaternion
    End Sub

    Public Sub UpdateRevolutionTransform(revolution As Vector3D) Implements ITransformComponent.UpdateRevolutionTransform
        _originRevolutionX = New Quaternion(Constants.XAxis, revolution.X)
        _originRevolutionY = New Quaternion(Constants.YAxis, revolution.Y)
        _originRevolutionZ = New Quaternion(Constants.ZAxis, revolution.Z)
        ' Uses the same composition as the rotation, but writes to the second rotate transform,
        ' which follows the first one in the group.
        _originRevolutionQuaternion = New QuaternionRotation3D(_originRevolutionZ * _originRevolutionX * _originRevolutionY)    '4,2
        _originRevolutionTransfrom.Rotation = _originRevolutionQuaternion

    End Sub
#End Region
End Class
