' Plain stand-in for the Petzold.Media3D mesh library (not available here): just enough for the WPF
' part to compile; its meshes are empty, so it renders nothing.
Imports System.Windows.Media.Media3D

Namespace Petzold.Media3D
    ''' <summary>
    ''' Cylinder (or cone) mesh from Point1 with Radius1 to Point2 with Radius2; Geometry is left
    ''' empty.
    ''' </summary>
    Public Class Cylinder

        Public Property Point1 As Point3D

        Public Property Point2 As Point3D

        Public Property Radius1 As Double

        Public Property Radius2 As Double

        Public ReadOnly Property Geometry As New MeshGeometry3D

    End Class
End Namespace
