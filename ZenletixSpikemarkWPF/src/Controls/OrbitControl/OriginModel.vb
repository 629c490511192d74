' Draws one axis marker for the orbit view: a thin bar 1.5 long in the given colour, plus a small
' square textured with the label text. The bar mesh is built once in the constructor.
' OnUpdateModel rebuilds the label, the materials and the transforms from the current Fill,
' rotations and origin each time it runs.
Imports Petzold.Media3D
Imports System.Windows
Imports System.Windows.Media.Media3D
Imports System.Windows.Media
Imports System.Windows.Controls

Namespace Controls.OrbitControl
    ''' <summary>
    ''' Displays the Origin marker for the Orbit Control.
    ''' </summary>
    Public Class OriginModel : Inherits ModelBase

        Private _originLabel As String
        Public Sub New(ByVal originLabel As String, ByVal fillColor As Color)
            Dim m As New BoxMesh With {
                .Depth = 0.03,
                .Height = 0.03,
                .Width = 1.5
            }
            _mesh = m.Geometry

            _originLabel = originLabel

            Fill = New Windows.Media.SolidColorBrush(fillColor)
        End Sub

        Protected Overrides Sub OnUpdateModel()
            Dim labelMesh As New BoxMesh() With {
                .Depth = 0.01,
                .Height = 0.5,
                .Width = 0.5
            }

            ' The label text is painted through a VisualBrush onto a 0.5 square box, with Fill as
            ' the text colour and a transparent background so that only the letters show.
            Dim labelText As New TextBlock()
            labelText.Text = _originLabel
            labelText.VerticalAlignment = System.Windows.VerticalAlignment.Center
            labelText.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
            labelText.Foreground = Fill
            labelText.Background = New SolidColorBrush(Colors.Transparent)

            Dim labelDisplay As New VisualBrush(labelText)
            Dim backMaterial As New DiffuseMaterial()
            backMaterial.Brush = labelDisplay

            Dim labelModel As New GeometryModel3D(labelMesh.Geometry, backMaterial)
            Dim transformGroup As New Transform3DGroup
            ' Only the label "Y" is turned 270 degrees about Z before the shift; any other text
            ' keeps the unrotated layout.
            If _originLabel = "Y" Then
                transformGroup.Children.Add(New RotateTransform3D(New AxisAngleRotation3D(New Vector3D(0, 0, 1), 270)))
            End If
            transformGroup.Children.Add(New TranslateTransform3D(0.75, 0.25, 0)) 'move the label over to the middle of the object
            labelModel.Transform = transformGroup

            Dim barModel As New GeometryModel3D
            barModel.Geometry = _mesh
            barModel.Material = New DiffuseMaterial(Fill)

            Dim transforms As New Transform3DGroup()

            ' Rotations are added in X, Y, Z order and only for angles above zero, so a negative
            ' angle such as -90 adds no rotation at all. The origin shift comes last, so the
            ' rotations turn the marker about the model's own origin before it is moved.
            If RotationX > 0 Then
                Dim rotX As New RotateTransform3D(New AxisAngleRotation3D(New Vector3D(1, 0, 0), RotationX))
                transforms.Children.Add(rotX)
            End If

            If RotationY > 0 Then
                Dim rotY As New RotateTransform3D(New AxisAngleRotation3D(New Vector3D(0, 1, 0), RotationY))
                transforms.Children.Add(rotY)
            End If

            If RotationZ > 0 Then
                Dim rotZ As New RotateTransform3D(New AxisAngleRotation3D(New Vector3D(0, 0, 1), RotationZ))
                transforms.Children.Add(rotZ)
            End If

            Dim locXyz = New TranslateTransform3D(OriginX, OriginY, OriginZ)

            transforms.Children.Add(locXyz)

            Dim grp As New Model3DGroup()
            grp.Children.Add(barModel)
            grp.Children.Add(labelModel)
            grp.Transform = transforms
            Visual3DModel = grp
        End Sub
    End Class
End Namespace
