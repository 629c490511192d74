' Drives the scenery visual for a static target. It takes a single-axis position from a motor
' movement and refreshes the visual's transforms whenever that position changes. It also gives the
' visual fixed orange coloring, a visible chocolate front marker and no outline.
Imports Zenletix.SpikemarkCore, System.Windows, System.Windows.Media, System.Windows.Media.Media3D

Namespace ViewModels.Visuals
Public Class StaticTargetSceneryController
    Inherits SceneryVisualController

    Private _movementPositionProvider As TargetMoveToSingleAxisProviderAdapter
    Private Shared ReadOnly FRONT_MARKER_COLOR As Color = Colors.Chocolate

    Protected Overrides ReadOnly Property MainPositionProvider As ISingleAxisPositionProvider
        Get
            Return _movementPositionProvider
        End Get
    End Property

    Public Sub New(movement As SpikemarkCore.Movements.MotorMovement, motor As SpikemarkCore.Motor)
        MyBase.New(motor.Scenery, 1.0)

        ' MainPositionProvider returns this field, so it stays Nothing until this line runs.
        _movementPositionProvider = New TargetMoveToSingleAxisProviderAdapter(movement)
        AddHandler _movementPositionProvider.AxisPositionChanged, AddressOf Me.OnPositionProviderUpdate

        UpdatePositionProviders()

        UpdateDynamicTransforms()
    End Sub

    ''' <summary>
    ''' Create a wagon visual matching a motor filled in wagon
    ''' </summary>
    Protected Overrides Sub ConstructSceneryVisual()
        MyBase.ConstructSceneryVisual()

        ' Styling follows the base call so that it applies to the visual that call leaves in
        ' _sceneryVisual.
        CType(_sceneryVisual, IMaterialTarget).UpdateColor(Colors.Orange)
        _sceneryVisual.UpdateFrontMarkerColor(FRONT_MARKER_COLOR)

        _sceneryVisual.SetOutlineVisibility(False)
        _sceneryVisual.SetFrontMarkerVisibility(True)
    End Sub

    Private Sub OnPositionProviderUpdate()
        ' The transform update runs through the dispatcher's Invoke, so it executes on that
        ' dispatcher's thread rather than the thread raising the position event.
        GetADispatcher().Invoke(Sub() UpdateDynamicTransforms())
    End Sub
End Class
End Namespace
