' Plain stand-in for the Petzold.Media3D mesh library (not available here): just enough for the WPF
' part to compile; its meshes are empty, so it renders nothing.
Imports System.Windows.Media.Media3D

Namespace Petzold.Media3D
    ''' <summary>
    ''' Box mesh of the given width, height and depth; Geometry is left empty.
    ''' </summary>
    Public Class BoxMesh

        Public Property Width As Double

        Public Property Height As Double

        Public Property Depth As Double

        Public ReadOnly Property Geometry As New MeshGeometry3D

        Public Sub Freeze()
        End Sub

    End Class
End Namespace
