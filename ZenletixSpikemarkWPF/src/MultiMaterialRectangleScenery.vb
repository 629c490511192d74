' Shows scenery as a box that can have a separate material on each of its six faces, with a
' fallback material for any face that has none. The box is unit-sized and centred on the origin,
' so its extent and position come from the transforms supplied by the base class. Face materials
' are stored in a dictionary and mirrored onto the box's matching face properties.
Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports Ab3d.DirectX
Imports Zenletix.SpikemarkWPF.ViewModels.Structures
Imports Zenletix.SpikemarkWPF.ViewModels.Visuals

Public Class MultiMaterialRectangleScenery
    Inherits BaseSceneryVisual

    Private _scenery As Ab3d.Visuals.MultiMaterialBoxVisual3D
    Public Overrides ReadOnly Property Scenery As ModelVisual3D
        Get
            Return _scenery
        End Get
    End Property
    Public Overrides ReadOnly Property SupportsFaceMaterials As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Records the material set on each face; Nothing means the face uses the fallback material.
    ''' </summary>
    Dim _faceMaterials As New Dictionary(Of ModelFaceType, Material) From {
        {ModelFaceType.Top, Nothing},
        {ModelFaceType.Bottom, Nothing},
        {ModelFaceType.Left, Nothing},
        {ModelFaceType.Right, Nothing},
        {ModelFaceType.Front, Nothing},
        {ModelFaceType.Back, Nothing}
    }

    Private _currentDefaultMaterial As Material
    Public Sub New(sceneryDims As Size3D, baseTransform As Transform3D, Optional sizeMultiplier As Double = 1)
        MyBase.New(sceneryDims, baseTransform, sizeMultiplier)

        ' A Transform3DGroup applies its children in order, so the scale transform is applied
        ' before the offset transform.
        Dim tg As New Transform3DGroup
        tg.Children.Add(_scaleTransform)
        tg.Children.Add(_offsetTransform)

        _scenery = New Ab3d.Visuals.MultiMaterialBoxVisual3D() With {.CenterPosition = New Point3D(0, 0, 0), .Size = New Size3D(1, 1, 1), .Transform = tg}

        ' The box starts blue and visible.
        UpdateMaterial(New DiffuseMaterial(Brushes.Blue))

        Visual.Children.Add(_scenery)
        SetSceneryVisibility(True)
    End Sub

    Public Overrides Sub SetSceneryVisibility(isVisible As Boolean)
        _scenery.IsVisible = isVisible
    End Sub

    Public Overrides Sub UpdateColor(color As SolidColorBrush)
        UpdateMaterial(New DiffuseMaterial(color))
    End Sub

    ''' <summary>
    ''' Sets the fallback material, which shows on every face whose own material is Nothing.
    ''' </summary>
    Public Overrides Sub UpdateMaterial(material As Material)
        _currentDefaultMaterial = material
        _scenery.FallbackMaterial = material
    End Sub

    Public Overrides Sub UpdateFaceMaterial(faceIndex As ModelFaceType, Optional material As Material = Nothing)
        ' All clears every face so the given material shows everywhere; a Nothing material also
        ' clears the fallback.
        If faceIndex = ModelFaceType.All Then
            ' Loops over a copy of the keys because the recursive call writes into the dictionary.
            For Each key In _faceMaterials.Keys.ToList()
                UpdateFaceMaterial(key, Nothing)
            Next
            UpdateMaterial(material)
        Else
            ' Any value other than All and the six faces is stored here but matches no Case below,
            ' so no face changes.
            _faceMaterials(faceIndex) = material

            Select Case faceIndex
                Case ModelFaceType.Top
                    _scenery.TopMaterial = material

                Case ModelFaceType.Bottom
                    _scenery.BottomMaterial = material

                Case ModelFaceType.Left
                    _scenery.LeftMaterial = material

                Case ModelFaceType.Right
                    _scenery.RightMaterial = material

                Case ModelFaceType.Front
                    _scenery.FrontMaterial = material

                Case ModelFaceType.Back
                    _scenery.BackMaterial = material

            End Select
        End If
    End Sub
End Class
