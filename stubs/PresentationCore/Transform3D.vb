' Stands in, at run time only, for System.Windows.Media.Media3D.Transform3D of WPF's
' PresentationCore, which Mono does not have. Nothing compiles against this assembly.
Namespace System.Windows.Media.Media3D
    ''' <summary>
    ''' The base of the 3D transforms.
    ''' </summary>
    Public MustInherit Class Transform3D

        ''' <summary>
        ''' Returns where the point lands after this transform.
        ''' </summary>
        Public Function Transform(point As Point3D) As Point3D
            Return TransformPoint(point)
        End Function

        Friend MustOverride Function TransformPoint(point As Point3D) As Point3D

    End Class
End Namespace
