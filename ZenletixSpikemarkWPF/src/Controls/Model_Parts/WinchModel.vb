' Builds the 3D picture of one motor track: reverse and forward limit markers, a straight track,
' the wagon, a see-through target wagon, a selection outline and one marker per spike. The
' constructor creates the fixed parts once and registers each in _children and in the visual tree.
' BindToMotorViewModel then drives their offsets, sizes, colours and opacity from the motor view
' model and its BackingMotor, and UnBindFromMotorViewModel clears those bindings again. AddSpike
' builds a SpikeModel for each spike and positions it with the same converter type used for the
' wagon. SpikeModel turns its offset, height and rotation into a frozen cylinder topped by a
' sphere.
Imports System.Windows.Media.Media3D
Imports Petzold.Media3D
Imports Zenletix.SpikemarkCore
Imports System.Windows.Data
Imports System.Windows
Imports Zenletix.SpikemarkWPF.Converters
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports Zenletix.SpikemarkCore.Spikes
Imports Zenletix.SpikemarkWPF.Controls.Model_Parts.Base_Classes
Imports System.Windows.Media

Namespace Controls.Model_Parts
    ''' <summary>
    ''' A representation of a Winch or Fixed Stagehand that can go
    ''' between two or multiple positions on a motor track
    ''' </summary>
    Public Class WinchModel : Inherits MotorVMModelGroupBase

        ''' <summary>
        ''' Each part is registered twice, in _children and through AddVisual3DChild, in the same
        ''' order; AddSpike follows the same two-step pattern for spikes.
        ''' </summary>
        Public Sub New()
            MyBase.New
            _revLimitModel = New RevLimitModel
            _fwdLimitModel = New FwdLimitModel
            _trackModel = New StraightTrackModel
            _wagonModel = New RectangularWagonModel
            _wagonTargetModel = New RectangularWagonModel

            'Default to an invisible target wagon
            _wagonTargetModel.Fill = TARGET_INVISIBLE_BRUSH

            _selectionBounds = New SelectionBoundsModel

            _children.Add(_revLimitModel)
            _children.Add(_fwdLimitModel)
            _children.Add(_trackModel)
            _children.Add(_wagonModel)
            _children.Add(_wagonTargetModel)
            _children.Add(_selectionBounds)

            AddVisual3DChild(_revLimitModel)
            AddVisual3DChild(_fwdLimitModel)
            AddVisual3DChild(_trackModel)
            AddVisual3DChild(_wagonModel)
            AddVisual3DChild(_wagonTargetModel)
            AddVisual3DChild(_selectionBounds)
        End Sub

        Protected Overrides Sub BindToMotorViewModel(mtrVm As MotorVM)

            'Wagon location transform
            Dim wgnLocConv As New MotorPositionToOffsetConverter()
            ' The wagon offset is derived from three motor values: the present position,
            ' MinReverse and Units.
            Dim pathsA As String() = {BuildString("Position", "Value"), BuildString("Position", "MinReverse"), BuildString("Position", "Units")}
            MultiBind(pathsA, mtrVm.BackingMotor, PositionOffsetProperty, _wagonModel, wgnLocConv)
            ' The target wagon reads CurrentMovement.Position.Value instead of the present
            ' position, with the same MinReverse and Units inputs, so both wagons are placed on
            ' the same scale.
            Dim pathsT As String() = {BuildString("CurrentMovement", "Position", "Value"), BuildString("Position", "MinReverse"), BuildString("Position", "Units")}
            MultiBind(pathsT, mtrVm.BackingMotor, PositionOffsetProperty, _wagonTargetModel, wgnLocConv)

            'Limit location transforms
            Dim mtrLmtLocConv As New MotorLimitsToLimitOffsetConverter()
            ' The first three paths resolve against BackingMotor, but WagonSizeX resolves against
            ' the view model itself, which is why each MultiBind below passes a separate source
            ' per path.
            Dim waysLmt As String() = {BuildString("Position", "MaxForward"), BuildString("Position", "MinReverse"),
                                       BuildString("Position", "Units"), BuildString("Scenery", "WagonSizeX")}
            ' One set of inputs and one converter class feed three targets: the forward limit's
            ' offset, the track length and the selection bounds length. The reverse limit gets no
            ' offset binding and keeps its default position.
            MultiBind(waysLmt, {mtrVm.BackingMotor, mtrVm.BackingMotor, mtrVm.BackingMotor, mtrVm}, PositionOffsetProperty, _fwdLimitModel, mtrLmtLocConv)
            MultiBind(waysLmt, {mtrVm.BackingMotor, mtrVm.BackingMotor, mtrVm.BackingMotor, mtrVm}, StraightTrackModel.LengthProperty, _trackModel, mtrLmtLocConv)
            MultiBind(waysLmt, {mtrVm.BackingMotor, mtrVm.BackingMotor, mtrVm.BackingMotor, mtrVm}, SelectionBoundsModel.LengthProperty, _selectionBounds, mtrLmtLocConv)

            ' The wagon maps size X to Length, Y to Height and Z to Width; the selection bounds
            ' take only Height and Width here because their Length comes from the limits binding
            ' above.
            Bind(mtrVm, WagonModelBase.LengthProperty, _wagonModel, Nothing, "Scenery", "WagonSizeX")
            Bind(mtrVm, WagonModelBase.HeightProperty, _wagonModel, Nothing, "Scenery", "WagonSizeY")
            Bind(mtrVm, WagonModelBase.WidthProperty, _wagonModel, Nothing, "Scenery", "WagonSizeZ")

            Bind(mtrVm, SelectionBoundsModel.HeightProperty, _selectionBounds, Nothing, "Scenery", "WagonSizeY")
            Bind(mtrVm, SelectionBoundsModel.WidthProperty, _selectionBounds, Nothing, "Scenery", "WagonSizeZ")

            'Scale the target wagon slightly larger than the wagon
            Dim wgnScaleConv As New ScaleByConverter()
            ' With the parameter 1.001, a wagon length of 2 gives a target length of about 2.002,
            ' so the target's faces sit just outside the wagon's.
            Bind(mtrVm, WagonModelBase.LengthProperty, _wagonTargetModel, wgnScaleConv, 1.001, "Scenery", "WagonSizeX")
            Bind(mtrVm, WagonModelBase.HeightProperty, _wagonTargetModel, wgnScaleConv, 1.001, "Scenery", "WagonSizeY")
            Bind(mtrVm, WagonModelBase.WidthProperty, _wagonTargetModel, wgnScaleConv, 1.001, "Scenery", "WagonSizeZ")

            'Set the rotation and origin of the wagon
            Bind(mtrVm, RotationXProperty, Nothing, "Scenery", "WagonOrientationX")
            Bind(mtrVm, RotationYProperty, Nothing, "Scenery", "WagonOrientationY")
            Bind(mtrVm, RotationZProperty, Nothing, "Scenery", "WagonOrientationZ")
            Bind(mtrVm, OriginXProperty, Nothing, "Scenery", "WagonOriginX")
            Bind(mtrVm, OriginYProperty, Nothing, "Scenery", "WagonOriginY")
            Bind(mtrVm, OriginZProperty, Nothing, "Scenery", "WagonOriginZ")

            'Bind whether to show the target wagon
            Dim statusToTargetVisible As New MovementStatusToTargetVisibleConverter
            ' Visibility is driven from the movement's State onto this group's
            ' WagonTargetVisibleProperty rather than onto the target wagon itself; until then the
            ' target keeps TARGET_INVISIBLE_BRUSH from the constructor.
            Bind(mtrVm.BackingMotor, WagonTargetVisibleProperty, Me, statusToTargetVisible, "CurrentMovement", "State")

            Bind(mtrVm, FillProperty, _wagonModel, Nothing, "StateColorBrush")

            'Is the switch tripped?
            Dim limitFillConv As New SwitchStateToBrushConverter()
            ' Each limit marker's colour follows its own switch under Faults, through one shared
            ' converter instance.
            Bind(mtrVm.BackingMotor, FillProperty, _fwdLimitModel, limitFillConv, "Faults", "FwdLimitSwitch")
            Bind(mtrVm.BackingMotor, FillProperty, _revLimitModel, limitFillConv, "Faults", "RevLimitSwitch")

            ' The selection bounds and target wagon are not bound to the scenery opacity.
            Bind(mtrVm, FillOpacityProperty, _fwdLimitModel, Nothing, "Scenery", "Opacity")
            Bind(mtrVm, FillOpacityProperty, _revLimitModel, Nothing, "Scenery", "Opacity")
            Bind(mtrVm, FillOpacityProperty, _wagonModel, Nothing, "Scenery", "Opacity")
            Bind(mtrVm, FillOpacityProperty, _trackModel, Nothing, "Scenery", "Opacity")

            Dim selectedConverter As New SelectedBooleanToBrushConverter
            Bind(mtrVm, FillProperty, _selectionBounds, selectedConverter, "IsSelected")

        End Sub

        ''' <summary>
        ''' Clears bindings on this group and on each of the six fixed parts created in the
        ''' constructor.
        ''' </summary>
        Protected Overrides Sub UnBindFromMotorViewModel()
            BindingOperations.ClearAllBindings(Me)

            BindingOperations.ClearAllBindings(_fwdLimitModel)
            BindingOperations.ClearAllBindings(_revLimitModel)
            BindingOperations.ClearAllBindings(_wagonModel)
            BindingOperations.ClearAllBindings(_wagonTargetModel)
            BindingOperations.ClearAllBindings(_trackModel)
            BindingOperations.ClearAllBindings(_selectionBounds)
        End Sub

        Protected Overrides Sub AddSpike(spike As Spike)

            'Create a spike
            Dim newSpike As New SpikeModel()

            ' Data must already hold a MotorVM. Any other type makes CType throw
            ' InvalidCastException, and Nothing yields Nothing, which then fails when BackingMotor
            ' is read below.
            Dim motorVm As MotorVM = CType(Data, MotorVM)
            newSpike.Data = spike

            'Set the location of the spike
            Dim paths As String() = {"Value", BuildString("Position", "MinReverse"), BuildString("Position", "Units")}
            ' The spike's own Value takes the place of the motor position, while MinReverse and
            ' Units still come from the motor. A spike whose value equals the wagon's position
            ' therefore lands at the wagon's offset.
            MultiBind(paths, {spike, motorVm.BackingMotor, motorVm.BackingMotor}, PositionOffsetProperty, newSpike, New MotorPositionToOffsetConverter)

            'Bind the spike's height to the motor's height
            Bind(motorVm.BackingMotor, SpikeModel.HeightProperty, newSpike, Nothing, "Scenery", "WagonSizeY")

            ' The spike's Stagehand follows this group's Data, the same view model cast to MotorVM
            ' above.
            Bind(Me, SpikeModel.StagehandProperty, newSpike, Nothing, "Data")
            Bind(motorVm, FillOpacityProperty, newSpike, Nothing, "Scenery", "Opacity")

            ' The spike is stored in _spikes and _children and added to the scene; InvalidateModel
            ' then asks for the group to be rebuilt.
            _spikes.Add(newSpike)
            _children.Add(newSpike)
            AddVisual3DChild(newSpike)

            InvalidateModel()
        End Sub

    End Class

    ''' <summary>
    ''' Draws a spike as a cylinder whose radius grows from 0.01 at the base to 0.125 at the top,
    ''' capped by a sphere of radius 0.25. It is orange unless Fill is changed and is shifted along
    ''' X by PositionOffset.
    ''' </summary>
    Public Class SpikeModel : Inherits ModelBase

        Private Const SPHERE_RADIUS As Double = 1 / 4
        Private Const HEIGHT_ADDITION As Double = 0.5 'A little extra height so the spike looks better.

        ''' <summary>
        ''' A Height change rebuilds the geometry through OnHeightChanged; the default of 0 still
        ''' draws a 0.5-tall spike because of HEIGHT_ADDITION.
        ''' </summary>
        Public Shared HeightProperty As DependencyProperty =
            DependencyProperty.Register("Height", GetType(Double), GetType(SpikeModel),
                                        New PropertyMetadata(0.0, AddressOf OnHeightChanged))

        ''' <summary>
        ''' The change handler only forwards to an empty overridable hook, so setting Stagehand does
        ''' not redraw the spike.
        ''' </summary>
        Public Shared StagehandProperty As DependencyProperty =
            DependencyProperty.Register("Stagehand", GetType(StagehandVM), GetType(SpikeModel),
                                        New PropertyMetadata(Nothing, AddressOf OnStagehandPropertyChanged))

        Public Sub New()
            Fill = New SolidColorBrush(Colors.Orange)
        End Sub

        ''' <summary>
        ''' The offset is baked into the frozen transform built in OnUpdateModel, so each change
        ''' must invalidate the model for the spike to move.
        ''' </summary>
        Protected Overrides Sub OnPositionOffsetChanged(oldValue As Double, newValue As Double)
            MyBase.OnPositionOffsetChanged(oldValue, newValue)

            InvalidateModel()
        End Sub


        Public Property Height As Double
            Get
                Return CDbl(GetValue(HeightProperty))
            End Get
            Set(ByVal value As Double)
                SetValue(HeightProperty, value)
            End Set
        End Property

        Private Shared Sub OnHeightChanged(
            d As DependencyObject,
            e As DependencyPropertyChangedEventArgs)
            Dim target = CType(d, SpikeModel)
            Dim oldValue = CDbl(e.OldValue)
            Dim newValue = CDbl(e.NewValue)
            target.OnHeightChanged(oldValue, newValue)
        End Sub

        Public Property Stagehand As StagehandVM
            Get
                Return CType(GetValue(StagehandProperty), StagehandVM)
            End Get
            Set(ByVal value As StagehandVM)
                SetValue(StagehandProperty, value)
            End Set
        End Property

        Private Shared Sub OnStagehandPropertyChanged(
           d As DependencyObject,
           e As DependencyPropertyChangedEventArgs)
            Dim target = CType(d, SpikeModel)
            Dim oldValue = CType(e.OldValue, StagehandVM)
            Dim newValue = CType(e.NewValue, StagehandVM)
            target.OnStagehandPropertyChanged(oldValue, newValue)
        End Sub

        Protected Overridable Sub OnStagehandPropertyChanged(oldValue As StagehandVM, newValue As StagehandVM)
        End Sub

        Protected Sub OnHeightChanged(oldValue As Double, newValue As Double)
            InvalidateModel()
        End Sub

        Protected Overridable Sub OnRotationChanged(oldValue As Double, newValue As Double)
            InvalidateModel()
        End Sub

        Protected Overrides Sub OnFillOpacityChanged(oldOpacity As Double, newOpacity As Double)
            ' Opacity is turned into all-or-nothing visibility: a value within 0.001 of 1, such as
            ' 0.9995, shows the spike, and anything else, such as 0.5, collapses it.
            If Doubles.AreEqual(newOpacity, 1, 0.001) Then
                MyBase.Visibility = Windows.Visibility.Visible
            Else
                MyBase.Visibility = Windows.Visibility.Collapsed
            End If
        End Sub

        Protected Overrides Sub OnUpdateModel()
            Dim sphereMsh = New SphereMesh()
            Dim cylindr = New Cylinder()

            sphereMsh = New SphereMesh
            sphereMsh.Radius = SPHERE_RADIUS
            cylindr = New Cylinder


            Dim lineMaterial As New DiffuseMaterial(Fill)

            cylindr.Radius1 = 1 / 100
            cylindr.Radius2 = 1 / 8
            cylindr.Point1 = New Point3D(0, 0, 0)
            ' Example: Height 2 puts the top of the cylinder, and the sphere centre below, at y =
            ' 2.5.
            cylindr.Point2 = New Point3D(0, Height + HEIGHT_ADDITION, 0)


            Dim lineModel As New Media3D.GeometryModel3D With {.Geometry = cylindr.Geometry, .Material = lineMaterial}
            ' Frozen parts cannot be modified, so each update builds fresh objects instead of
            ' editing these.
            lineModel.Freeze()

            Dim sphereModel As New Media3D.GeometryModel3D With {
                .Geometry = sphereMsh.Geometry,
                .Transform = New TranslateTransform3D(0, Height + HEIGHT_ADDITION, 0),
                .Material = lineMaterial
            }
            sphereModel.Freeze()

            Dim spikeGroup As New Model3DGroup
            spikeGroup.Children.Add(lineModel)
            spikeGroup.Children.Add(sphereModel)

            Dim transformAll As New Transform3DGroup()
            Dim trnsLoc As New TranslateTransform3D(PositionOffset, 0, 0)
            Dim trnsRot As New RotateTransform3D(New AxisAngleRotation3D(New Vector3D(0, 1, 0), RotationY))

            ' Transform3DGroup applies its children in order, so the spike is first moved along X
            ' and then rotated about the Y axis through the origin. With offset 3 and RotationY
            ' 90, it ends at z = -3 instead of x = 3.
            transformAll.Children.Add(trnsLoc)
            transformAll.Children.Add(trnsRot)
            spikeGroup.Transform = transformAll
            spikeGroup.Freeze()
            Visual3DModel = spikeGroup


        End Sub
    End Class

End Namespace
