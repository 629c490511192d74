' Stands in, at run time only, for System.Windows.Media.Media3D.AxisAngleRotation3D of WPF's
' PresentationCore, which Mono does not have. Nothing compiles against this assembly.
Namespace System.Windows.Media.Media3D
    ''' <summary>
    ''' A rotation by an angle in degrees about an axis through the origin, right-handed: a
    ''' positive angle turns counterclockwise when the axis points at the viewer, so 90 degrees
    ''' about Y takes (1,0,0) to (0,0,-1).
    ''' </summary>
    Public NotInheritable Class AxisAngleRotation3D
        Inherits Rotation3D

        Private ReadOnly _axis As Vector3D
        Private ReadOnly _angle As Double

        Public Sub New(axis As Vector3D, angle As Double)
            _axis = axis
            _angle = angle
        End Sub

        ''' <summary>
        ''' Rotates through the unit quaternion of the axis and half the angle. A zero axis gives
        ''' no rotation.
        ''' </summary>
        Friend Overrides Function Rotate(point As Point3D) As Point3D
            Dim length = Math.Sqrt(_axis._x * _axis._x + _axis._y * _axis._y + _axis._z * _axis._z)
            If length = 0 Then Return point
            Dim halfAngle = (_angle Mod 360) * Math.PI / 360
            Dim sine = Math.Sin(halfAngle) / length
            Dim qx = _axis._x * sine
            Dim qy = _axis._y * sine
            Dim qz = _axis._z * sine
            Dim qw = Math.Cos(halfAngle)

            Dim xx = 2 * qx * qx, yy = 2 * qy * qy, zz = 2 * qz * qz
            Dim xy = 2 * qx * qy, xz = 2 * qx * qz, yz = 2 * qy * qz
            Dim wx = 2 * qw * qx, wy = 2 * qw * qy, wz = 2 * qw * qz

            Return New Point3D(
                point._x * (1 - (yy + zz)) + point._y * (xy - wz) + point._z * (xz + wy),
                point._x * (xy + wz) + point._y * (1 - (xx + zz)) + point._z * (yz - wx),
                point._x * (xz - wy) + point._y * (yz + wx) + point._z * (1 - (xx + yy)))
        End Function

    End Class
End Namespace
