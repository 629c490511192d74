Imports System.Windows.Media.Media3D
Imports Ab3d.DirectX.Utilities
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

''' <summary>
''' The live 3D view of one motor in the main stage view: its scenery and track follow the motor's
''' position, and a click on them selects the motor.
''' </summary>
Public Class DynamicSceneryController
    Inherits BaseMotorSceneryController
    Implements ISelectable

    ''' <summary>
    ''' The wagon itself; it is rebuilt when the wagon style changes.
    ''' </summary>
    Private _sceneryVisual As ISceneryVisual

    Private _eventSource As BaseEventSource3D
    Private _isSelected As Boolean

    Public Sub New(motorVM As MotorVM)
        MyBase.New(motorVM)

        ConstructSceneryVisual()
    End Sub

    Protected Overrides Function GetPositionProvider() As ISingleAxisPositionProvider
        Return New MotorToSingleAxisProviderAdapter(BackingMotorVM)
    End Function

    Protected Overrides Sub BuildSceneryVisuals()
        MyBase.BuildSceneryVisuals()

        ConstructSceneryVisual()
    End Sub

    ''' <summary>
    ''' Winches are boxes, turntables and periaktoi are cylinders; all share the scenery transforms
    ''' of the base class, so the wagon moves with the motor.
    ''' </summary>
    Private Sub ConstructSceneryVisual()
        If _sceneryVisual IsNot Nothing Then
            VisualGroup.Children.Remove(_sceneryVisual.Visual)
        End If

        Select Case _scenery.WagonStyle
            Case WagonType.turntable
                _sceneryVisual = New CylinderScenery(SceneryDimensions(), TransformGroup)
            Case WagonType.periaktos
                _sceneryVisual = New CylinderScenery(SceneryDimensions(), TransformGroup, _scenery.PeriaktosSides)
            Case Else
                _sceneryVisual = New RectangleScenery(SceneryDimensions(), TransformGroup)
        End Select

        _sceneryVisual.SetOutlineVisibility(_isSelected)
        VisualGroup.Children.Add(_sceneryVisual.Visual)
    End Sub

    Private Function SceneryDimensions() As Size3D
        Return New Size3D(_scenery.WagonSizeX, _scenery.WagonSizeY, _scenery.WagonSizeZ)
    End Function

    Protected Overrides Sub OnSceneryDimensionsChanged(axisChanged As Axis)
        MyBase.OnSceneryDimensionsChanged(axisChanged)

        _sceneryVisual.SetSize(SceneryDimensions())
    End Sub

    Protected Overrides Sub UpdateScenerySides(sides As Integer)
        If _scenery.WagonStyle = WagonType.periaktos Then
            _sceneryVisual.SetScenerySides(sides)
        End If
    End Sub

#Region "ISelectable"

    Public Property EventSource As BaseEventSource3D Implements ISelectable.EventSource
        Get
            Return _eventSource
        End Get
        Set(value As BaseEventSource3D)
            _eventSource = value
        End Set
    End Property

    Public Property IsSelected As Boolean Implements ISelectable.IsSelected
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            If value <> _isSelected Then
                _isSelected = value
                _sceneryVisual.SetOutlineVisibility(value)
                RaiseEvent SelectionChanged(Me, New SelectionEventArgs(value))
            End If
        End Set
    End Property

    Public Event SelectionChanged As EventHandler(Of SelectionEventArgs) Implements ISelectable.SelectionChanged

    Public Sub SelectVisual() Implements ISelectable.SelectVisual
        IsSelected = True
    End Sub

    Public Sub UnselectVisual() Implements ISelectable.UnselectVisual
        IsSelected = False
    End Sub

    ''' <summary>
    ''' Hits anywhere on the visual group (wagon or track) carry this controller as CustomData,
    ''' which is how the selection manager finds the stagehand that was clicked.
    ''' </summary>
    Public Sub InitializeSelectable() Implements ISelectable.InitializeSelectable
        _eventSource = New VisualEventSource3D(VisualGroup) With {
            .Name = BackingMotor.Name,
            .CustomData = Me
        }
    End Sub

#End Region

End Class
