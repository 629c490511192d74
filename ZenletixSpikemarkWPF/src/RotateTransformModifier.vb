' Rotates the offsets of a translation about the origin by a quaternion. The rotation matrix is
' cached and rebuilt whenever Rotation is set, so Modify only multiplies one vector.
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

Public Class RotateTransformModifier
    Implements ITransformModifier

    Private _rotationMatrix As Matrix3D
    Private _rotation As Quaternion
    Public Property Rotation As Quaternion
        Get
            Return _rotation
        End Get
        Set(value As Quaternion)
            _rotation = value
            UpdateRotationMatrix()
        End Set
    End Property

    Public Sub New(ByVal rotation As Quaternion)
        _rotation = rotation
        UpdateRotationMatrix()
    End Sub

    Public Sub Modify(transform As Media3D.Transform3D) Implements ITransformModifier.Modify
        Dim translate = TryCast(transform, TranslateTransform3D)
        ' Only TranslateTransform3D instances are changed; any other transform passes through
        ' untouched.
        If translate IsNot Nothing Then
            Dim originalPosition As New Vector3D(translate.OffsetX, translate.OffsetY, translate.OffsetZ)
            Dim modifiedPosition As Vector3D = _rotationMatrix.Transform(originalPosition)

            translate.OffsetX = modifiedPosition.X
            translate.OffsetY = modifiedPosition.Y
            translate.OffsetZ = modifiedPosition.Z
        End If
    End Sub

    Private Sub UpdateRotationMatrix()
        ' Resetting to identity first keeps earlier rotations from accumulating. Matrix3D is a
        ' structure, so Rotate changes the field in place. Example: 90 degrees about Z maps offset
        ' (1,0,0) to (0,1,0).
        _rotationMatrix = Matrix3D.Identity
        _rotationMatrix.Rotate(Rotation)
    End Sub
End Class
