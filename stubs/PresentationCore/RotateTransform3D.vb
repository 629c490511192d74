' Stands in, at run time only, for System.Windows.Media.Media3D.RotateTransform3D of WPF's
' PresentationCore, which Mono does not have. Nothing compiles against this assembly.
Namespace System.Windows.Media.Media3D
    ''' <summary>
    ''' Applies a rotation about the origin.
    ''' </summary>
    Public NotInheritable Class RotateTransform3D
        Inherits Transform3D

        Private ReadOnly _rotation As Rotation3D

        Public Sub New(rotation As Rotation3D)
            _rotation = rotation
        End Sub

        Friend Overrides Function TransformPoint(point As Point3D) As Point3D
            Return _rotation.Rotate(point)
        End Function

    End Class
End Namespace
