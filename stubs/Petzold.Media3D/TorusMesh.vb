' Plain stand-in for the Petzold.Media3D mesh library (not available here): just enough for the WPF
' part to compile; its meshes are empty, so it renders nothing.
Imports System.Windows.Media.Media3D

Namespace Petzold.Media3D
    ''' <summary>
    ''' Torus mesh of the given ring and tube radii; Geometry is left empty.
    ''' </summary>
    Public Class TorusMesh

        Public Property Radius As Double

        Public Property TubeRadius As Double

        Public ReadOnly Property Geometry As New MeshGeometry3D

    End Class
End Namespace
