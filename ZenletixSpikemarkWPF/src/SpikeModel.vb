' Draws a single spike marker: an orange pole topped by a sphere, placed at a distance from the
' vertical axis and an angle around it. Height, RotationY and the inherited PositionOffset each
' invalidate the model, and OnUpdateModel builds and freezes a new Model3DGroup from their current
' values. Stagehand and PreviewCue are only stored here. The mouse handler reads them when the
' spike is clicked in preview mode, to move the matching cue movement onto this spike.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Windows.Markup
Imports Petzold.Media3D

Public Class SpikeModel
    Inherits ModelBase

    ''' <summary>
    ''' Radius of the sphere at the pole's top; the pole's own radii are fixed in OnUpdateModel.
    ''' </summary>
    Private Const SPHERE_RADIUS As Double = 0.25
    ''' <summary>
    ''' Added to Height for both the pole's top point and the sphere's offset, so a Height of 0
    ''' still yields a 0.5-unit pole.
    ''' </summary>
    Private Const HEIGHT_ADDITION As Double = 0.5

    ''' <summary>
    ''' Each registration names a shared callback that casts the sender to SpikeModel and passes
    ''' typed old and new values to an instance handler.
    ''' </summary>
    Public Shared HeightProperty As DependencyProperty = DependencyProperty.Register("Height", GetType(System.Double), GetType(SpikeModel), New PropertyMetadata(CDbl(0), New PropertyChangedCallback(AddressOf OnHeightChanged)))
    Public Shared StagehandProperty As DependencyProperty = DependencyProperty.Register("Stagehand", GetType(SpikemarkCore.Stagehand), GetType(SpikeModel), New PropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf OnStagehandPropertyChanged)))
    Public Shared PreviewCueProperty As DependencyProperty = DependencyProperty.Register("PreviewCue", GetType(SpikemarkCore.Movement), GetType(SpikeModel), New PropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf OnPreviewCueChanged)))

    Public Shared RotationYProperty As DependencyProperty = DependencyProperty.Register("RotationY", GetType(System.Double), GetType(SpikeModel), New PropertyMetadata(CDbl(0), New PropertyChangedCallback(AddressOf OnRotationYChanged)))


    Sub New()
        MyBase.New()


        ' Default colour; OnUpdateModel builds one DiffuseMaterial from Fill, so the pole and the
        ' sphere share it.
        Me.Fill = Brushes.Orange
    End Sub

    ''' <summary>
    ''' PositionOffset is the spike's distance from the rotation axis, so a change has to rebuild
    ''' the transform as well.
    ''' </summary>
    Protected Overrides Sub OnPositionOffsetChanged(oldValue As Double, newValue As Double)
        MyBase.OnPositionOffsetChanged(oldValue, newValue)
        InvalidateModel()
    End Sub

    Public Property Height As Double
        Get
            Return GetValue(HeightProperty)
        End Get
        Set(value As Double)
            SetValue(HeightProperty, value)
        End Set
    End Property
    Private Shared Sub OnHeightChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim target As SpikeModel = CType(d, SpikeModel)
        Dim oldValue As Double = CType(e.OldValue, Double)
        Dim newValue As Double = CType(e.NewValue, Double)
        target.OnHeightChanged(oldValue, newValue)
    End Sub

    Public Property Stagehand As SpikemarkCore.Stagehand
        Get
            Return GetValue(StagehandProperty)
        End Get
        Set(value As SpikemarkCore.Stagehand)
            SetValue(StagehandProperty, value)
        End Set
    End Property
    Private Shared Sub OnStagehandPropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim target As SpikeModel = CType(d, SpikeModel)
        Dim oldValue As SpikemarkCore.Stagehand = CType(e.OldValue, SpikemarkCore.Stagehand)
        Dim newValue As SpikemarkCore.Stagehand = CType(e.NewValue, SpikemarkCore.Stagehand)
        target.OnStagehandPropertyChanged(oldValue, newValue)
    End Sub

    Public Property PreviewCue As SpikemarkCore.Movement
        Get
            Return GetValue(PreviewCueProperty)
        End Get
        Set(value As SpikemarkCore.Movement)
            SetValue(PreviewCueProperty, value)
        End Set
    End Property
    Private Shared Sub OnPreviewCueChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim target As SpikeModel = CType(d, SpikeModel)
        Dim oldValue As SpikemarkCore.Movement = CType(e.OldValue, SpikemarkCore.Movement)
        Dim newValue As SpikemarkCore.Movement = CType(e.NewValue, SpikemarkCore.Movement)
        target.OnPreviewCueChanged(oldValue, newValue)
    End Sub

    Public Property RotationY As Double
        Get
            Return GetValue(RotationYProperty)
        End Get
        Set(value As Double)
            SetValue(RotationYProperty, value)
        End Set
    End Property
    Private Shared Sub OnRotationYChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim target As SpikeModel = CType(d, SpikeModel)
        Dim oldValue As Double = CType(e.OldValue, Double)
        Dim newValue As Double = CType(e.NewValue, Double)
        ' RotationY forwards to OnRotationChanged, whose name differs from the property's.
        target.OnRotationChanged(oldValue, newValue)
    End Sub

    ''' <summary>
    ''' Empty overridable hooks; the mouse handler reads Stagehand and PreviewCue directly rather
    ''' than reacting here.
    ''' </summary>
    Protected Overridable Sub OnStagehandPropertyChanged(oldValue As SpikemarkCore.Stagehand, newValue As SpikemarkCore.Stagehand)
    End Sub
    Protected Overridable Sub OnPreviewCueChanged(oldValue As SpikemarkCore.Movement, newValue As SpikemarkCore.Movement)
    End Sub
    Protected Sub OnHeightChanged(oldValue As Double, newValue As Double)
        Me.InvalidateModel()
    End Sub
    Protected Overridable Sub OnRotationChanged(oldValue As Double, newValue As Double)
        Me.InvalidateModel()
    End Sub
    ''' <summary>
    ''' Builds the whole model again each time. Example: Height 2 gives a pole that widens from
    ''' radius 0.01 at y=0 to 0.125 at y=2.5, with the sphere centred at y=2.5.
    ''' </summary>
    Protected Overrides Sub OnUpdateModel()
        Dim groupShape As SphereMesh = New SphereMesh()
        Dim poleShape As Cylinder = New Cylinder()
        groupShape = New SphereMesh()
        groupShape.Radius = SPHERE_RADIUS

        poleShape = New Cylinder()

        MyBase.OnUpdateModel()

        Dim surfaceMaterial As DiffuseMaterial = New DiffuseMaterial(Me.Fill)

        poleShape.Radius1 = 0.01
        poleShape.Radius2 = 0.125
        poleShape.Point1 = New Point3D(0, 0, 0)
        poleShape.Point2 = New Point3D(0, Height + HEIGHT_ADDITION, 0)
        Dim poleModel As GeometryModel3D = New GeometryModel3D()
        poleModel.Geometry = poleShape.Geometry
        poleModel.Material = surfaceMaterial
        ' Frozen parts cannot be changed afterwards, so each property change produces a fresh
        ' group instead of editing this one.
        poleModel.Freeze()
        Dim groupModel As GeometryModel3D = New GeometryModel3D()
        groupModel.Geometry = groupShape.Geometry
        groupModel.Transform = New TranslateTransform3D(0, Height + HEIGHT_ADDITION, 0)
        groupModel.Material = surfaceMaterial
        groupModel.Freeze()
        Dim g As Model3DGroup = New Model3DGroup()
        g.Children.Add(poleModel)
        g.Children.Add(groupModel)
        ' Order matters: the translate is applied first and then the rotation about Y, so the
        ' spike sweeps a circle of radius PositionOffset. PositionOffset 1.5 with RotationY 90
        ' degrees moves the base from (1.5,0,0) to (0,0,-1.5).
        Dim tg As Transform3DGroup = New Transform3DGroup()
        Dim tt As TranslateTransform3D = New TranslateTransform3D(Me.PositionOffset, 0, 0)

        Dim rt As RotateTransform3D = New RotateTransform3D(New AxisAngleRotation3D(New Vector3D(0, 1, 0), Me.RotationY))
        tg.Children.Add(tt)
        tg.Children.Add(rt)

        g.Transform = tg
        g.Freeze()
        Me.Visual3DModel = g
    End Sub

    ''' <summary>
    ''' Tunnelling handler, so it runs before descendants see the press. In preview mode, clicking
    ''' finds the stagehand's movement whose parent is the preview cue and sets that movement's
    ''' Position to this spike's Data. With no preview cue or no matching movement, nothing changes.
    ''' </summary>
    Private Sub SpikeModel_PreviewMouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.PreviewMouseDown
        If Me.IsPreviewMode AndAlso Not Me.PreviewCue Is Nothing Then
            'change the preview spike to the current spike
            Dim cueMovement As SpikemarkCore.Movement = Me.Stagehand.Movements.GetMovementByParent(Me.PreviewCue)
            If Not cueMovement Is Nothing Then
                cueMovement.Position = CType(Me.Data, SpikemarkCore.Spike)
            End If
        End If
    End Sub
End Class
