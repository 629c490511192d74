' Target marker for a circular wagon. It uses the parent's diameter, height and arrow brush but
' draws only the arrow, rotated about Y by PositionOffset degrees.
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

Imports Petzold.Media3D


Public Class CircularWagonTargetModel
    Inherits CircularWagonModel

    ''' <summary>
    ''' Only invalidates and skips the cylinder rebuild, since this model's update never draws the
    ''' cylinder.
    ''' </summary>
    Protected Overrides Sub OnDiameterChanged(ByVal oldValue As Double, ByVal newValue As Double)
        Me.InvalidateModel()

    End Sub

    Protected Overrides Sub OnUpdateModel()

        ' Arrow sizing matches the parent, so Diameter 1 gives an arrow 1.5 wide.
        Dim radius As Double = Me.Diameter / 2

        'Make the arrow model
        Dim arrowMesh As New BoxMesh
        arrowMesh.Depth = 0.25
        arrowMesh.Width = radius + 1
        Dim arrowHeight As Double = Me.Height + 0.125
        arrowMesh.Height = arrowHeight

        Dim arrowModel As New GeometryModel3D
        Dim arrowTransforms As New Transform3DGroup
        arrowModel.Geometry = arrowMesh.Geometry
        arrowModel.Material = New DiffuseMaterial(Me.ArrowFill)

        arrowTransforms.Children.Add( _
            New TranslateTransform3D(radius / 2, arrowHeight / 2, 0))
        arrowTransforms.Children.Add( _
            New RotateTransform3D(New AxisAngleRotation3D( _
                New Vector3D(0, 1, 0), 0)))
        arrowModel.Transform = arrowTransforms
        ' Freezing the transform group after assigning it makes it read-only, so it cannot be
        ' changed later through the model.
        arrowTransforms.Freeze()

        'Add the arrow model in a model group
        Dim modelGroup3d As New Model3DGroup
        modelGroup3d.Children.Add(arrowModel)

        modelGroup3d.Transform = _
        New RotateTransform3D(New AxisAngleRotation3D( _
            New Vector3D(0, 1, 0), Me.PositionOffset))

        Visual3DModel = modelGroup3d

    End Sub

End Class
