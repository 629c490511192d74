Imports Ab3d.Common
Imports Ab3d.Visuals
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

''' <summary>
''' A unit box centred at the origin. Scale, then offset, turns it into the stored size standing
''' on y 0.
''' </summary>
Public Class RectangleScenery
    Inherits BaseSceneryVisual

    Public Overrides ReadOnly Property Scenery As ModelVisual3D
        Get
            Return _scenery
        End Get
    End Property
    Private _scenery As BoxVisual3D

    ''' <summary>
    ''' Constructs a _scenery with the bounding box visible or hidden as provided to the constructor
    ''' </summary>
    ''' <param name="sceneryDims"></param>
    ''' <param name="baseTransform">The transformation applied to the visual, typically in matrix form <c>u,v,w</c></param>
    Public Sub New(sceneryDims As Size3D, baseTransform As Transform3D, Optional sizeMultiplier As Double = 1)
        MyBase.New(sceneryDims, baseTransform, sizeMultiplier)
        Dim transformGroup As New Transform3DGroup()
        ' Scale must come before offset. If the order were reversed, the half-height offset
        ' would be multiplied by the height again.
        transformGroup.Children.Add(_scaleTransform)
        transformGroup.Children.Add(_offsetTransform)

        _scenery = New BoxVisual3D() With
                   {
                       .CenterPosition = New Point3D(0, 0, 0),
                       .Size = New Size3D(1, 1, 1),
                       .Material = New DiffuseMaterial(Brushes.Blue),
                       .Transform = transformGroup
                   }

        Visual.Children.Add(_scenery)
        ' The box is shown as soon as it is built, while the outline stays hidden.
        SetSceneryVisibility(True)
    End Sub

    ''' <inheritdoc cref="ViewModels.Visuals.IMaterialTarget.UpdateColor(SolidColorBrush)"/>
    Public Overrides Sub UpdateColor(color As SolidColorBrush)
        _scenery.Material = New DiffuseMaterial(color)
    End Sub

    ''' <inheritdoc cref="ViewModels.Visuals.IMaterialTarget.UpdateMaterial(Material)"/>
    Public Overrides Sub UpdateMaterial(material As Material)
        _scenery.Material = material
    End Sub

    ''' <inheritdoc cref="ISceneryVisual.SetSceneryVisibility"/>
    Public Overrides Sub SetSceneryVisibility(isVisible As Boolean)
        _scenery.IsVisible = isVisible
    End Sub

End Class
