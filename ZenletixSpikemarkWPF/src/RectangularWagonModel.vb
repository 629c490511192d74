' Renders a wagon as one box filled with Fill, rebuilt from Length, Width and Height whenever
' OnUpdateModel runs.
Imports System.Windows.Media.Media3D
Imports Petzold.Media3D

Public Class RectangularWagonModel
    Inherits WagonModelBase

    Public Sub New()
        _mesh = (New BoxMesh).Geometry
    End Sub

    Protected Overrides Sub OnUpdateModel()
        Dim mesh As New BoxMesh()
        ' Box Depth takes the wagon Width and box Width takes the Length, so the wagon's length
        ' runs along X.
        mesh.Depth = Me.Width
        mesh.Height = Me.Height
        mesh.Width = Me.Length
        _mesh = mesh.Geometry

        Dim model As New GeometryModel3D()
        model.Geometry = _mesh
        model.Material = New DiffuseMaterial(Me.Fill)
        Dim transform As New TranslateTransform3D(Me.Length / 2 + Me.PositionOffset, Me.Height / 2, 0)
        model.Transform = transform
        Me.Visual3DModel = model
    End Sub

End Class
