' Stands in, at run time only, for System.Windows.Media.Media3D.Rotation3D of WPF's
' PresentationCore, which Mono does not have. Nothing compiles against this assembly.
Namespace System.Windows.Media.Media3D
    ''' <summary>
    ''' The base of the rotations a RotateTransform3D applies.
    ''' </summary>
    Public MustInherit Class Rotation3D

        Friend MustOverride Function Rotate(point As Point3D) As Point3D

    End Class
End Namespace
