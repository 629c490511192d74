' Plain stand-in for the Petzold.Media3D mesh library (not available here): just enough for the WPF
' part to compile; its meshes are empty, so it renders nothing.
Imports System.Windows.Media.Media3D

Namespace Petzold.Media3D
    ''' <summary>
    ''' Sphere mesh of the given radius; Geometry is left empty.
    ''' </summary>
    Public Class SphereMesh

        Public Property Radius As Double

        Public ReadOnly Property Geometry As New MeshGeometry3D

    End Class
End Namespace
