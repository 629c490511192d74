' Applies an image-based diffuse material to each face of a 3D target, reading each face's file
' name from the material data and building a new image brush on every update. When the material
' data or the visual is replaced, every face in SupportedModelFaceTypes is refreshed. The material
' data's MaterialChanged event refreshes only the face it reports. Names the material data
' rejects, and images that fail to load, show the shared not-found drawing instead. No color,
' border or cache is involved.
Imports System.IO
Imports System.Windows, System.Windows.Controls, System.Windows.Media, System.Windows.Media.Media3D
Imports System.Windows.Media.Imaging

Namespace ViewModels.Visuals
Public Class MaterialController
    Private Shared ImageNotFoundBrush As DrawingBrush =
        Application.Current.FindResource("ImageNotFoundIconWithBg")
    Private _materialVm As IMaterialData
    Private _visual As IMaterialTarget
    Private _opacity As Double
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

            ' Re-assigning the same object returns early so MaterialChanged is not handled twice.
            If _materialVm Is value Then Exit Property

            If _materialVm IsNot Nothing Then RemoveHandler _materialVm.MaterialChanged, AddressOf OnTextureChanged

            _materialVm = value
            AddHandler _materialVm.MaterialChanged, AddressOf OnTextureChanged
            InitializeMaterials()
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
            InitializeMaterials()
        End Set
    End Property

    Public Sub New(materialVm As IMaterialData, texturable As IMaterialTarget, _
                   Optional opacity As Double = 1.0)
        If materialVm Is Nothing Then Throw New ArgumentNullException(NameOf(materialVm), $"TextureVM cannot be null.")
        If texturable Is Nothing Then _
            Throw New ArgumentNullException(NameOf(texturable), $"Visual cannot be null.")

        ' _visual is set before assigning MaterialVM, because that setter refreshes all faces, and
        ' SetFaceMaterial returns without painting while there is no visual.
        _visual = texturable
        _opacity = opacity
        Me.MaterialVM = materialVm
        InitializeMaterials()
    End Sub

    Private Sub InitializeMaterials()
        For Each faceIndex In MaterialVM.SupportedModelFaceTypes
            SetFaceMaterial(faceIndex)
        Next
    End Sub

    Private Sub OnTextureChanged(sender As Object, e As ModelFaceType)
        SetFaceMaterial(e)
    End Sub

    Private Sub SetFaceMaterial(faceIndex As ModelFaceType)
        ' With no visual, or a visual without per-face support, the face is skipped entirely, so
        ' its existing material is neither replaced nor cleared.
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
        Dim validImageBrush As Boolean = MaterialVM.IsValidFileName(fileName)
        If validImageBrush Then
            Try
                ' Each call builds a new BitmapImage from the name, which is read as either an
                ' absolute or a relative URI.
                Dim imageBrush As New ImageBrush(New BitmapImage(New Uri(fileName, UriKind.RelativeOrAbsolute)))
                Dim width As Double = imageBrush.ImageSource.Width
                Dim height As Double = imageBrush.ImageSource.Height
                brush = imageBrush
            Catch ex As Exception
                ' Any failure while building the image switches to the not-found drawing below.
                validImageBrush = False
            End Try
        End If

        ' If we don't have a valid image to display, default to using the broken image icon.
        If Not validImageBrush Then
            Dim drawing = ImageNotFoundBrush.Drawing
            Dim width As Double = drawing.Bounds.Width
            Dim height As Double = drawing.Bounds.Height
            brush = New DrawingBrush(drawing)
        End If

        ' Opacity is set on the brush rather than on the material, so loaded images and the
        ' fallback drawing fade the same way.
        brush.Opacity = _opacity

        Return brush
    End Function

End Class
End Namespace
