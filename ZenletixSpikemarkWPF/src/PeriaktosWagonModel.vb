Imports System.Windows
Imports System.Windows.Media.Media3D

''' <summary>
''' A periaktos wagon: the circular wagon with its cylinder body drawn as a prism of Sides faces
''' inside the same Diameter and Height.
''' </summary>
Public Class PeriaktosWagonModel
    Inherits CircularWagonModel

    Public Shared SidesProperty As DependencyProperty = DependencyProperty.Register("Sides", GetType(Integer), GetType(PeriaktosWagonModel), New PropertyMetadata(3, AddressOf OnSidesChanged))
    Public Property Sides As Integer
        Get
            Return CInt(GetValue(SidesProperty))
        End Get
        Set(ByVal value As Integer)
            SetValue(SidesProperty, value)
        End Set
    End Property
    Private Shared Sub OnSidesChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        DirectCast(d, PeriaktosWagonModel).InvalidateModel()
    End Sub

    ''' <summary>
    ''' The base builds the body (first child) and the arrow; the body's mesh is then swapped for
    ''' the prism.
    ''' </summary>
    Protected Overrides Sub OnUpdateModel()
        MyBase.OnUpdateModel()

        DirectCast(DirectCast(Visual3DModel, Model3DGroup).Children(0), GeometryModel3D).Geometry = CreatePrismMesh()
    End Sub

    ''' <summary>
    ''' One side face (two triangles) plus one top and one bottom triangle to the centre per side,
    ''' all wound to face outwards. The base stands on y 0.
    ''' </summary>
    Private Function CreatePrismMesh() As MeshGeometry3D
        Dim mesh As New MeshGeometry3D
        Dim radius As Double = Me.Diameter / 2
        For i As Integer = 0 To Sides - 1
            Dim angle1 As Double = 2 * Math.PI * i / Sides
            Dim angle2 As Double = 2 * Math.PI * (i + 1) / Sides
            Dim p1 As New Point3D(radius * Math.Cos(angle1), 0, -radius * Math.Sin(angle1))
            Dim p2 As New Point3D(radius * Math.Cos(angle2), 0, -radius * Math.Sin(angle2))
            Dim first As Integer = mesh.Positions.Count
            For Each p As Point3D In {p1, p2, New Point3D(p2.X, Me.Height, p2.Z), New Point3D(p1.X, Me.Height, p1.Z), New Point3D(0, Me.Height, 0), New Point3D(0, 0, 0)}
                mesh.Positions.Add(p)
            Next
            For Each index As Integer In {0, 1, 2, 0, 2, 3, 3, 2, 4, 1, 0, 5}
                mesh.TriangleIndices.Add(first + index)
            Next
        Next
        Return mesh
    End Function

End Class
