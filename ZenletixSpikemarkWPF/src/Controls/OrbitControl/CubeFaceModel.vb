' Renders one labelled square face of the orbit cube and reports quick clicks on it. The
' constructor builds a thin 1 x 1 box mesh and the normal and hover brushes. Mouse enter and leave
' swap the inherited Fill between those brushes. OnUpdateModel reads Fill and the inherited
' rotation and origin values to build the face with its text laid over it. A left press and
' release within the tick threshold raise FaceClicked with the face itself, and the owning cube
' then identifies it by Text.
Imports System.Windows.Media.Media3D
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows

Namespace Controls.OrbitControl
Public Class CubeFaceModel
    Inherits ModelBase

    Public Delegate Sub FaceClickedEventHandler(ByVal face As CubeFaceModel)

    Public Event FaceClicked As FaceClickedEventHandler

    ''' <summary>
    ''' Longest press-to-release time, in Environment.TickCount milliseconds, that still counts as a
    ''' click; a longer hold, such as a drag, raises nothing.
    ''' </summary>
    Private Const FACE_TICK_THRESHOLD As Integer = 300

    Private _downTick As Integer

    Private ReadOnly _text As String

    Private ReadOnly _hoverBrush As Brush
    Private ReadOnly _normalBrush As Brush

    Public Sub New(ByVal text As String, ByVal fillColor As Color)
        ' A depth of 0.01 makes the box a near-flat square one unit wide, which the cube places at
        ' plus or minus 0.5 to form a unit cube.
        Dim m = New Petzold.Media3D.BoxMesh() With {.Depth = 0.01, .Height = 1, .Width = 1}
        _text = text
        _mesh = m.Geometry
        _normalBrush = New SolidColorBrush(fillColor)
        ' FindResource throws if no resource keyed HoverBrush can be reached from the application.
        _hoverBrush = CType(Application.Current.FindResource("HoverBrush"), Brush)
        Fill = _normalBrush
    End Sub

    Public ReadOnly Property Text As Object
        Get
            Return _text
        End Get
    End Property

    Private Sub PreviewMouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.PreviewMouseLeftButtonDown
        _downTick = GetTick()
    End Sub

    Private Sub PreviewMouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.PreviewMouseLeftButtonUp
        ' Example: a press at 2147483600 and a release at 50 after the wrap give 50 - 2147483600,
        ' which masks to 98 and so falls within the threshold; widening to Long keeps the
        ' subtraction from overflowing Integer.
        Dim upTick = GetTick()
        ' The ticks wrap to 0 after about 24.9 days, so the difference is taken modulo 2^31.
        If ((CLng(upTick) - _downTick) And Integer.MaxValue) <= FACE_TICK_THRESHOLD Then
            RaiseEvent FaceClicked(Me)
        End If
    End Sub

    Private Sub MouseOver(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseEnter
        Fill = _hoverBrush
    End Sub

    Private Sub MouseExit(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseLeave
        Fill = _normalBrush
    End Sub

    Protected Overrides Sub OnUpdateModel()

        Dim textBlock As New System.Windows.Controls.TextBlock()
        textBlock.Text = _text
        textBlock.VerticalAlignment = VerticalAlignment.Center
        textBlock.HorizontalAlignment = HorizontalAlignment.Center

        textBlock.Foreground = New SolidColorBrush(Colors.Black)

        ' The TextBlock is painted through a VisualBrush scaled to 80% width and 60% height about
        ' the brush center, so the label sits inside the face with a margin.
        Dim textContent As New VisualBrush(textBlock)
        textContent.Transform = New ScaleTransform(0.8, 0.6, 0.5, 0.5)

        Dim textMaterial As New DiffuseMaterial()
        textMaterial.Brush = textContent

        ' The label uses the same mesh as the face, so it lies on the face surface.
        Dim textVisual3d = New GeometryModel3D(_mesh, textMaterial)

        Dim faceVisual3d = New GeometryModel3D()
        faceVisual3d.Geometry = _mesh
        ' Fill is read when the model is built, so a hover brush change shows once the model is
        ' rebuilt.
        faceVisual3d.Material = New DiffuseMaterial(Fill)

        Dim model = New Model3DGroup()
        model.Children.Add(faceVisual3d)
        model.Children.Add(textVisual3d)

        Dim transform = New Transform3DGroup()

        ' Each rotation is added only for a positive angle, in X, Y, Z order. The translation
        ' comes last, so the face turns about its own center before it is moved to its origin.
        If RotationX > 0 Then
            Dim rotationXTrasform = New RotateTransform3D(New AxisAngleRotation3D(New Vector3D(1, 0, 0), RotationX))
            transform.Children.Add(rotationXTrasform)
        End If

        If RotationY > 0 Then
            Dim rotationYTrasform = New RotateTransform3D(New AxisAngleRotation3D(New Vector3D(0, 1, 0), RotationY))
            transform.Children.Add(rotationYTrasform)
        End If

        If RotationZ > 0 Then
            Dim rotationZTrasform = New RotateTransform3D(New AxisAngleRotation3D(New Vector3D(0, 0, 1), RotationZ))
            transform.Children.Add(rotationZTrasform)
        End If

        Dim translateTransform = New TranslateTransform3D(OriginX, OriginY, OriginZ)
        transform.Children.Add(translateTransform)

        model.Transform = transform

        Me.Visual3DModel = model
    End Sub

    Private Function GetTick() As Integer
        ' Masking clears the sign bit, so ticks stay between 0 and Integer.MaxValue, which the
        ' masked difference in PreviewMouseUp relies on.
        Return Environment.TickCount And Integer.MaxValue
    End Function

End Class
End Namespace
