' Stands in, at run time only, for System.Windows.Media.Media3D.TranslateTransform3D of WPF's
' PresentationCore, which Mono does not have. Nothing compiles against this assembly.
Namespace System.Windows.Media.Media3D
    ''' <summary>
    ''' Moves a point by a fixed offset.
    ''' </summary>
    Public NotInheritable Class TranslateTransform3D
        Inherits Transform3D

        Private ReadOnly _offsetX As Double
        Private ReadOnly _offsetY As Double
        Private ReadOnly _offsetZ As Double

        Public Sub New(offsetX As Double, offsetY As Double, offsetZ As Double)
            _offsetX = offsetX
            _offsetY = offsetY
            _offsetZ = offsetZ
        End Sub

        Friend Overrides Function TransformPoint(point As Point3D) As Point3D
            Return New Point3D(point._x + _offsetX, point._y + _offsetY, point._z + _offsetZ)
        End Function

    End Class
End Namespace
