' Paints a 3D target with a solid, partly transparent color and, when the target supports per-face
' materials, lays an image from each listed face's file name over it. Each image gets a border in
' the current color and is cached by file name in a dictionary shared by all instances. Unreadable
' or rejected files fall back to a shared not-found drawing. Replacing the material data, the
' visual or the color repaints everything through UpdateColor, while the material data's
' MaterialChanged event repaints only the face it reports.
Imports System.IO
Imports System.Windows, System.Windows.Controls, System.Windows.Media, System.Windows.Media.Media3D
Imports System.Windows.Media.Imaging

Namespace ViewModels.Visuals
Public Class ColorAndMaterialController
    ''' <summary>
    ''' Border width as a fraction of the image's shorter side, so a 200 by 100 image gets a 5-unit
    ''' border on every edge.
    ''' </summary>
    Private Const BORDER_PERCENTAGE As Double = 0.05
    ''' <summary>
    ''' Loaded from application resources when the type is first used, so Application.Current must
    ''' exist and hold this key, since FindResource throws when the key is missing.
    ''' </summary>
    Private Shared ImageNotFoundBrush As DrawingBrush =
        Application.Current.FindResource("ImageNotFoundIconWithBg")
    ''' <summary>
    ''' Shared by all instances and never emptied, so a file name loaded once keeps returning the
    ''' same brush for the life of the process.
    ''' </summary>
    Private Shared ImageBrushCache As New Dictionary(Of String, ImageBrush)
    Private _materialVm As IMaterialData
    Private _visual As IMaterialTarget
    Private _currentColor As SolidColorBrush
    Private _opacity As Double
    ''' <summary>
    ''' Copy of _currentColor's color carrying _opacity, used to paint the whole visual, while face
    ''' borders use the plain _currentColor.
    ''' </summary>
    Private _currentColorWithOpacity As SolidColorBrush
    ''' <summary>
    ''' Gets Or sets the model for what type of Texture is being applied to the model
    ''' </summary>
    Public Property MaterialVM As IMaterialData
        Get
            Return _materialVm
        End Get
        Set(value As IMaterialData)
            If value Is Nothing Then
                Throw New ArgumentNullException(NameOf(value), $"MaterialVM cannot be null.")
            End If

            ' Re-assigning the same object returns early so the handler is not attached a second
            ' time.
            If _materialVm Is value Then Exit Property

            If _materialVm IsNot Nothing Then RemoveHandler _materialVm.MaterialChanged, AddressOf OnTextureChanged

            _materialVm = value
            AddHandler _materialVm.MaterialChanged, AddressOf OnTextureChanged
            UpdateColor()
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets the SceneryVisual representing the object being textured.
    ''' </summary>
    Public Property Visual As IMaterialTarget
        Get
            Return _visual
        End Get
        Set(value As IMaterialTarget)
            If value Is _visual Then Exit Property
            _visual = value
            UpdateColor()
        End Set
    End Property
    Public Property CurrentColor As SolidColorBrush
        Get
            Return _currentColor
        End Get
        Set(value As SolidColorBrush)
            If value Is _currentColor Then Exit Property
            If value Is Nothing Then
                Throw New ArgumentNullException(NameOf(value), $"CurrentColor cannot be null.")
            End If
            _currentColor = value
            ' The copy is rebuilt from the stored _opacity, so a new color keeps the transparency
            ' given at construction.
            _currentColorWithOpacity = New SolidColorBrush(_currentColor.Color) With {.Opacity = _opacity}
            UpdateColor()
        End Set
    End Property

    Public Sub New(materialVm As IMaterialData, texturable As IMaterialTarget, color As Brush, _
                   Optional opacity As Double = 1.0)
        If materialVm Is Nothing Then Throw New ArgumentNullException(NameOf(materialVm), $"TextureVM cannot be null.")
        If texturable Is Nothing Then _
            Throw New ArgumentNullException(NameOf(texturable), $"Visual cannot be null.")

        ' The color must be a SolidColorBrush. Any other Brush fails this cast, and Nothing fails
        ' on the next line.
        _currentColor = CType(color, SolidColorBrush)
        _currentColorWithOpacity = New SolidColorBrush(_currentColor.Color) With {.Opacity = opacity}
        _opacity = opacity
        ' Fields are filled before assigning MaterialVM, because that setter calls UpdateColor,
        ' which reads _visual and _currentColorWithOpacity.
        _visual = texturable
        Me.MaterialVM = materialVm

        UpdateColor()
    End Sub

    Private Sub UpdateColor()
        ' The visual always gets the translucent color. Face materials are laid over it only when
        ' the visual reports support for them.
        If Not _visual.SupportsFaceMaterials Then
            _visual.UpdateColor(_currentColorWithOpacity)
        Else
            _visual.UpdateColor(_currentColorWithOpacity)
            ' Only need to set the face materials if we have a face to set them for.
            _materialVm.GetMaterialModelFaces.ForEach(
                Sub(faceIndex As ModelFaceType)
                    SetFaceMaterial(faceIndex)
                End Sub)
        End If
    End Sub

    Private Sub OnTextureChanged(sender As Object, e As ModelFaceType)
        SetFaceMaterial(e)
    End Sub

    Private Sub SetFaceMaterial(faceIndex As ModelFaceType)
        If _visual Is Nothing OrElse Not _visual.SupportsFaceMaterials Then
            Return
        End If

        Dim texture As String = _materialVm.GetMaterialFileName(faceIndex)
        If String.IsNullOrEmpty(texture) Then ' If there's no file selected, clear our textures.
            _visual.UpdateFaceMaterial(faceIndex, Nothing)
            Return
        End If

        Dim imageBrush = GetImageBrush(texture)
        Dim diffuseMaterial As New DiffuseMaterial(imageBrush)
        _visual.UpdateFaceMaterial(faceIndex, diffuseMaterial)
    End Sub

    Private Function GetImageBrush(fileName As String) As Brush
        If String.IsNullOrEmpty(fileName) Then Return Nothing

        Dim brush As Brush = Nothing
        ' The material data decides whether the name is acceptable. Rejected names skip loading
        ' and go straight to the not-found drawing.
        Dim validImageBrush As Boolean = MaterialVM.IsValidFileName(fileName)
        Dim width As Double = 0, height As Double = 0
        If validImageBrush Then
            Try
                Dim imageBrush As ImageBrush = Nothing
                ImageBrushCache.TryGetValue(fileName, imageBrush)
                If imageBrush Is Nothing Then
                    imageBrush = New ImageBrush(New BitmapImage(New Uri(fileName, UriKind.RelativeOrAbsolute)))
                    ImageBrushCache.Add(fileName, imageBrush)
                End If
                ' The image's own size sets the border dimensions. Any exception while creating or
                ' measuring the image is caught below and switches to the not-found drawing.
                width = imageBrush.ImageSource.Width
                height = imageBrush.ImageSource.Height
                brush = imageBrush
            Catch ex As Exception
                validImageBrush = False
            End Try
        End If

        ' If we don't have a valid image to display, default to using the broken image icon.
        If Not validImageBrush Then
            Dim drawing = ImageNotFoundBrush.Drawing
            width = drawing.Bounds.Width
            height = drawing.Bounds.Height
            brush = New DrawingBrush(drawing)
        End If

        If brush Is Nothing Then
            Return _currentColorWithOpacity
        End If

        ' The border size comes from the image or fallback size. Opacity is set on the combined
        ' brush, so the image and its colored frame fade together.
        brush = AddColorBorder(brush, width, height)
        brush.Opacity = _opacity

        Return brush
    End Function

    Private Function AddColorBorder(image As Brush, width As Double, height As Double) As Brush
        Dim borderPercentage As Double = BORDER_PERCENTAGE
        ' Example: a 200 by 100 image gives borderLength 5, a 210 by 110 background rectangle, and
        ' the image drawn at (5, 5) at its own size.
        Dim borderLength As Double = Math.Min(width, height) * borderPercentage

        Dim drawingGroup As New DrawingGroup()
        ' The border uses the current color without opacity, because the caller applies opacity to
        ' the whole group afterwards.
        Dim bgBrush As Brush = _currentColor
        drawingGroup.Children.Add(New GeometryDrawing(bgBrush, Nothing,
                                      New RectangleGeometry( _
                                          New Rect(0, 0, _
                                                   width + borderLength * 2, _
                                                   height + borderLength * 2))))
        ' Drawn second so it covers the background, leaving only the border strip of color
        ' visible.
        drawingGroup.Children.Add(New GeometryDrawing(image, Nothing,
                                      New RectangleGeometry( _
                                          New Rect(borderLength, _
                                                   borderLength, _
                                                   width, height))))

        Return New DrawingBrush(drawingGroup)
    End Function

End Class
End Namespace
