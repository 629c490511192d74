' Builds two 3D scene groups that draw a rotating stage wagon on a circular track: one uses a
' multi-sided periaktos wagon and the other a round turntable wagon. Each group is made of two
' limit markers, a track, a wagon, a target wagon and selection bounds. The constructor creates
' these parts and registers each in the child list and as a visual child. BindToMotorViewModel
' then ties sizes, angles, colours and opacity to the motor view model and its backing motor, and
' sizes several parts from one another through converter chains. UnBindFromMotorViewModel clears
' those bindings, AddSpike adds one spike marker per call, and OnWagonTargetVisibilityChanged
' swaps the target's arrow brush.
Imports System.Windows.Media.Media3D
Imports Zenletix.SpikemarkCore.Spikes
Imports Zenletix.SpikemarkWPF.Controls.Model_Parts.Base_Classes
Imports Zenletix.SpikemarkWPF.Converters
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace Controls.Model_Parts
    ''' <summary>
    ''' Apart from using the periaktos wagon and target types and binding the wagon's side count,
    ''' this class is wired the same way as TurntableModel below.
    ''' </summary>
    Public Class PeriaktosModel
        Inherits MotorVMModelGroupBase

        ''' <summary>
        ''' Margin added at each step outward: wagon diameter to track diameter, track diameter to
        ''' selection width and length, and wagon height to selection height. With a wagon diameter
        ''' of 4, the track is 4.375 across and the bounds 4.75.
        ''' </summary>
        Private Const TRACK_OFFSET As Double = 0.375

        ''' <summary>
        ''' Creates the six fixed parts and adds each to _children and as a visual child, in the
        ''' same order both times.
        ''' </summary>
        Public Sub New()
            _revLimitModel = New RevLimitModel
            _fwdLimitModel = New FwdLimitModel
            _trackModel = New CircularTrackModel
            _wagonModel = New PeriaktosWagonModel
            _wagonTargetModel = New PeriaktosWagonTargetModel
            ' The target starts with no Fill and an invisible arrow brush, so nothing of it shows
            ' until the bindings or the visibility handler change them.
            _wagonTargetModel.Fill = Nothing
            ' The DirectCast works only while PeriaktosWagonTargetModel is a PeriaktosWagonModel;
            ' otherwise it throws InvalidCastException when the group is built.
            DirectCast(_wagonTargetModel, PeriaktosWagonModel).ArrowFill = TARGET_INVISIBLE_BRUSH
            _selectionBounds = New SelectionBoundsModel

            _children.Add(_revLimitModel)
            _children.Add(_fwdLimitModel)
            _children.Add(_trackModel)
            _children.Add(_wagonModel)
            _children.Add(_wagonTargetModel)
            _children.Add(_selectionBounds)
            Me.AddVisual3DChild(_revLimitModel)
            Me.AddVisual3DChild(_fwdLimitModel)
            Me.AddVisual3DChild(_trackModel)
            Me.AddVisual3DChild(_wagonModel)
            Me.AddVisual3DChild(_wagonTargetModel)
            Me.AddVisual3DChild(_selectionBounds)
        End Sub

        ''' <summary>
        ''' Some bindings take their source from another part rather than the view model: the track
        ''' follows the wagon, and the bounds follow the track. Those parts therefore resize on
        ''' their own when the wagon's size changes.
        ''' </summary>
        Protected Overrides Sub BindToMotorViewModel(mtrVm As MotorVM)
            Dim rotConverter As New MotorPositionToTurntableRotationConverter()
            ' The wagon's position offset combines the motor's current position with the scenery's
            ' clockwise flag in one converter, so both values feed the drawn angle.
            MultiBind(
                {BuildString("Position", "Value"), BuildString("Scenery", "WagonRotationClockwise")},
                {mtrVm.BackingMotor, mtrVm},
                WagonModelBase.PositionOffsetProperty,
                _wagonModel,
                rotConverter)
            ' Same conversion, but fed from the position of the current movement, so the target
            ' wagon is placed by the move's position while the wagon is placed by the motor's.
            MultiBind(
                {BuildString("CurrentMovement", "Position", "Value"), BuildString("Scenery", "WagonRotationClockwise")},
                {mtrVm.BackingMotor, mtrVm},
                WagonModelBase.PositionOffsetProperty,
                _wagonTargetModel,
                rotConverter)
            ' The limit markers take the raw MaxForward and MinReverse values as Y rotation with
            ' no converter, so unlike the wagons they do not take the clockwise flag into account.
            Bind(mtrVm.BackingMotor,
                 ModelBase.RotationYProperty,
                 _fwdLimitModel,
                 Nothing,
                 {"Position", "MaxForward"})
            Bind(mtrVm.BackingMotor,
                 ModelBase.RotationYProperty,
                 _revLimitModel,
                 Nothing,
                 {"Position", "MinReverse"})

            ' Bind the track model and wagon to the mtrVm.
            MultiBind(
                {BuildString("Scenery", "WagonSizeX"), BuildString("Scenery", "WagonSizeZ")},
                mtrVm.BackingMotor,
                PeriaktosWagonModel.DiameterProperty,
                _wagonModel,
                New ReturnLargerConverter)
            ' The diameter bound just above is the larger of WagonSizeX and WagonSizeZ, so sizes
            ' of 3 and 5 give 5. The height comes from WagonSizeY alone.
            Bind(mtrVm,
                 WagonModelBase.HeightProperty,
                 _wagonModel,
                 Nothing,
                 {"Scenery", "WagonSizeY"})
            ' Bind the target wagon to be >= the actual wagon. Since our distance
            '  formula uses their centers, if the target is < the actual wagon,
            '  we will always have a little X left to it (fudge factor).
            Dim ScaleByConverter As New ScaleByConverter
            ' A factor of 1.001 keeps the target just larger than the wagon: a diameter of 4 gives
            ' 4.004. The height binding below does the same with WagonSizeY.
            Bind(_wagonModel, PeriaktosWagonModel.DiameterProperty, _wagonTargetModel, ScaleByConverter, 1.001, "Diameter")
            Bind(mtrVm, CircularWagonModel.HeightProperty, _wagonTargetModel, ScaleByConverter, 1.001, "Scenery", "WagonSizeY")

            ' One instance of each converter is shared by the bindings below, and each binding's
            ' parameter carries the constant to add or the divisor.
            Dim addConst As New AddConstantConverter()
            Dim divConv As New DivideByConverter()
            ' The track's diameter follows the wagon's bound diameter rather than the scenery
            ' directly, so it grows with whichever of WagonSizeX and WagonSizeZ is larger.
            Bind(_wagonModel, CircularTrackModel.DiameterProperty, _trackModel, addConst, TRACK_OFFSET, "Diameter")
            ' Bind the selection bounds to the previous two.
            Bind(_trackModel, SelectionBoundsModel.WidthProperty, _selectionBounds, addConst, TRACK_OFFSET, "Diameter")
            ' Length equals width, both the track diameter plus the offset, which gives a square
            ' footprint around the track; a 4.375 track gives 4.75 for both.
            Bind(_trackModel, SelectionBoundsModel.LengthProperty, _selectionBounds, addConst, TRACK_OFFSET, "Diameter")
            ' Height gains the same margin, so a WagonSizeY of 2 gives 2.375. The self-binding
            ' that follows divides the length by -2, so 4.75 becomes an OffsetX of -2.375.
            Bind(mtrVm, SelectionBoundsModel.HeightProperty, _selectionBounds, addConst, TRACK_OFFSET, "Scenery", "WagonSizeY")
            ' Bind the boundstriangle offset to be half it's size in the negative direction, so it
            '  will be centered on the track.
            Bind(_selectionBounds, SelectionBoundsModel.OffsetXProperty, _selectionBounds, divConv, -2, "Length")

            ' Bind the track model and wagon to the mtrVm.
            Bind(_trackModel, ModelBase.PositionOffsetProperty, _fwdLimitModel, divConv, 2, "Diameter")
            ' Both limit markers sit at half the track diameter, which is the track's radius:
            ' 4.375 gives 2.1875.
            Bind(_trackModel, ModelBase.PositionOffsetProperty, _revLimitModel, divConv, 2, "Diameter")

            ' Bind the wagon's rotation and origin.
            Bind(mtrVm, ModelBase.RotationXProperty, Nothing, {"Scenery", "WagonOrientationX"})
            Bind(mtrVm, ModelBase.RotationYProperty, Nothing, {"Scenery", "WagonOrientationY"})
            Bind(mtrVm, ModelBase.RotationZProperty, Nothing, {"Scenery", "WagonOrientationZ"})
            Bind(mtrVm, ModelBase.OriginXProperty, Nothing, {"Scenery", "WagonOriginX"})
            Bind(mtrVm, ModelBase.OriginYProperty, Nothing, {"Scenery", "WagonOriginY"})
            Bind(mtrVm, ModelBase.OriginZProperty, Nothing, {"Scenery", "WagonOriginZ"})
            ' Only the wagon receives PeriaktosSides; the target wagon has no side-count binding
            ' here.
            Bind(mtrVm, PeriaktosWagonModel.SidesProperty, _wagonModel, Nothing, {"Scenery", "PeriaktosSides"})
            ' Opacity is bound part by part: the track, the wagon and both limit markers get it,
            ' but the target wagon and the selection bounds do not.
            Bind(mtrVm, ModelBase.FillOpacityProperty, _trackModel, Nothing, {"Scenery", "Opacity"})
            Bind(mtrVm, ModelBase.FillOpacityProperty, _wagonModel, Nothing, {"Scenery", "Opacity"})

            Dim switchConverter As New MovementStatusToTargetVisibleConverter
            ' The converter turns the current movement's State into the Boolean
            ' WagonTargetVisibleProperty, which is held on this group rather than on the target
            ' part.
            Bind(mtrVm.BackingMotor, WagonTargetVisibleProperty, Me, switchConverter, "CurrentMovement", "State")
            ' Binds the target's arrow brush to its own Fill, which the constructor cleared.
            ' OnWagonTargetVisibilityChanged also writes ArrowFill directly, so both paths act on
            ' the same property.
            Bind(_wagonTargetModel, PeriaktosWagonModel.ArrowFillProperty, _wagonTargetModel, Nothing, "Fill")

            ' Bind the wagon's color to the mtrVm's color. The wagon model derives from
            '  buttonmodel which has a color property.
            Bind(mtrVm, PeriaktosWagonModel.FillProperty, _wagonModel, Nothing, "StateColorBrush")

            ' Bind limit switch colors to the backing motor's faults.
            Dim grayOnFaultSwitch As New SwitchStateToBrushConverter
            ' Each limit marker takes its fill from its own switch's fault state through the
            ' shared converter: forward from FwdLimitSwitch, reverse from RevLimitSwitch.
            Bind(mtrVm.BackingMotor, PeriaktosWagonModel.FillProperty, _fwdLimitModel, grayOnFaultSwitch, "Faults", "FwdLimitSwitch")
            Bind(mtrVm.BackingMotor, PeriaktosWagonModel.FillProperty, _revLimitModel, grayOnFaultSwitch, "Faults", "RevLimitSwitch")
            Bind(mtrVm, ModelBase.FillOpacityProperty, _fwdLimitModel, Nothing, "Scenery", "Opacity")
            Bind(mtrVm, ModelBase.FillOpacityProperty, _revLimitModel, Nothing, "Scenery", "Opacity")

            ' Bind the selection model's fill to the mtrvm.
            Dim selectedConverter As New SelectedBooleanToBrushConverter
            ' The selection bounds take their colour from IsSelected alone; their size comes from
            ' the track bindings above.
            Bind(mtrVm, PeriaktosWagonModel.FillProperty, _selectionBounds, selectedConverter, "IsSelected")
        End Sub

        ''' <summary>
        ''' Clears the bindings held by this group and its six fixed parts. Each call stands alone,
        ''' so the order of the calls does not matter.
        ''' </summary>
        Protected Overrides Sub UnBindFromMotorViewModel()
            System.Windows.Data.BindingOperations.ClearAllBindings(Me)
            System.Windows.Data.BindingOperations.ClearAllBindings(_fwdLimitModel)
            System.Windows.Data.BindingOperations.ClearAllBindings(_revLimitModel)
            System.Windows.Data.BindingOperations.ClearAllBindings(_wagonModel)
            System.Windows.Data.BindingOperations.ClearAllBindings(_wagonTargetModel)
            System.Windows.Data.BindingOperations.ClearAllBindings(_trackModel)
            System.Windows.Data.BindingOperations.ClearAllBindings(_selectionBounds)
        End Sub

        ''' <summary>
        ''' Builds one marker per call and places it on the track like the wagon. Its angle comes
        ''' from the spike's Value and the clockwise flag, its radius from half the track diameter,
        ''' and its height from WagonSizeY.
        ''' </summary>
        Protected Overrides Sub AddSpike(spike As Spike)
            Dim newModel As New SpikeModel
            ' CType requires Data to hold a MotorVM or Nothing; any other type throws
            ' InvalidCastException here.
            Dim mtrVm = CType(Data, MotorVM)
            newModel.Data = spike
            Dim rotConverter As New MotorPositionToTurntableRotationConverter()
            MultiBind(
                {"Value", BuildString("Scenery", "WagonRotationClockwise")},
                {spike, mtrVm},
                SpikeModel.RotationYProperty,
                newModel,
                rotConverter)
            Dim divConv As New DivideByConverter()
            Bind(_trackModel, ModelBase.PositionOffsetProperty, newModel, divConv, 2, "Diameter")
            Bind(mtrVm, SpikeModel.HeightProperty, newModel, Nothing, "Scenery", "WagonSizeY")
            ' Every spike's Stagehand follows this group's Data, so replacing Data updates each
            ' spike added so far.
            Bind(Me, SpikeModel.StagehandProperty, newModel, Nothing, "Data")
            Bind(mtrVm, ModelBase.FillOpacityProperty, newModel, Nothing, "Scenery", "Opacity")

            ' Registers the marker in _spikes as well as in the two places the constructor uses,
            ' and calls InvalidateModel only once the child is in place.
            _spikes.Add(newModel)
            _children.Add(newModel)
            Me.AddVisual3DChild(newModel)
            InvalidateModel()
        End Sub

        ''' <summary>
        ''' oldValue is ignored; the new flag alone picks between the visible and invisible target
        ''' brushes.
        ''' </summary>
        Protected Overrides Sub OnWagonTargetVisibilityChanged(oldValue As Boolean, newValue As Boolean)
            If newValue Then
                DirectCast(_wagonTargetModel, PeriaktosWagonModel).ArrowFill = TARGET_VISIBLE_BRUSH
            Else
                DirectCast(_wagonTargetModel, PeriaktosWagonModel).ArrowFill = TARGET_INVISIBLE_BRUSH
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Wired like PeriaktosModel above, but with the circular wagon and target types and no
    ''' side-count binding.
    ''' </summary>
    Public Class TurntableModel
        Inherits MotorVMModelGroupBase

        ''' <summary>
        ''' Has the same value as PeriaktosModel's constant but is declared separately, so changing
        ''' one leaves the other as it is.
        ''' </summary>
        Private Const TRACK_OFFSET As Double = 0.375

        Public Sub New()
            _revLimitModel = New RevLimitModel
            _fwdLimitModel = New FwdLimitModel
            _trackModel = New CircularTrackModel
            _wagonModel = New CircularWagonModel
            _wagonTargetModel = New CircularWagonTargetModel
            _wagonTargetModel.Fill = Nothing
            ' The DirectCast works only while CircularWagonTargetModel is a CircularWagonModel;
            ' otherwise construction throws InvalidCastException.
            DirectCast(_wagonTargetModel, CircularWagonModel).ArrowFill = TARGET_INVISIBLE_BRUSH
            _selectionBounds = New SelectionBoundsModel

            _children.Add(_revLimitModel)
            _children.Add(_fwdLimitModel)
            _children.Add(_trackModel)
            _children.Add(_wagonModel)
            _children.Add(_wagonTargetModel)
            _children.Add(_selectionBounds)
            Me.AddVisual3DChild(_revLimitModel)
            Me.AddVisual3DChild(_fwdLimitModel)
            Me.AddVisual3DChild(_trackModel)
            Me.AddVisual3DChild(_wagonModel)
            Me.AddVisual3DChild(_wagonTargetModel)
            Me.AddVisual3DChild(_selectionBounds)
        End Sub

        ''' <summary>
        ''' The binding chain matches PeriaktosModel's. For example, a larger wagon size of 6 gives
        ''' a 6.006 target, a 6.375 track, 6.75 bounds with an OffsetX of -3.375, and limit markers
        ''' at 3.1875.
        ''' </summary>
        Protected Overrides Sub BindToMotorViewModel(mtrVm As MotorVM)
            Dim rotConverter As New MotorPositionToTurntableRotationConverter()
            MultiBind(
                {BuildString("Position", "Value"), BuildString("Scenery", "WagonRotationClockwise")},
                {mtrVm.BackingMotor, mtrVm},
                WagonModelBase.PositionOffsetProperty,
                _wagonModel,
                rotConverter)
            ' The target wagon is placed from the current movement's position through the same
            ' converter instance the wagon uses.
            MultiBind(
                {BuildString("CurrentMovement", "Position", "Value"), BuildString("Scenery", "WagonRotationClockwise")},
                {mtrVm.BackingMotor, mtrVm},
                WagonModelBase.PositionOffsetProperty,
                _wagonTargetModel,
                rotConverter)
            ' As in PeriaktosModel, the limit angles are the raw MaxForward and MinReverse values,
            ' with no clockwise handling.
            Bind(mtrVm.BackingMotor,
                 ModelBase.RotationYProperty,
                 _fwdLimitModel,
                 Nothing,
                 {"Position", "MaxForward"})
            Bind(mtrVm.BackingMotor,
                 ModelBase.RotationYProperty,
                 _revLimitModel,
                 Nothing,
                 {"Position", "MinReverse"})

            ' Bind the track model and wagon to the mtrVm.
            MultiBind(
                {BuildString("Scenery", "WagonSizeX"), BuildString("Scenery", "WagonSizeZ")},
                mtrVm.BackingMotor,
                CircularWagonModel.DiameterProperty,
                _wagonModel,
                New ReturnLargerConverter)
            Bind(mtrVm,
                 WagonModelBase.HeightProperty,
                 _wagonModel,
                 Nothing,
                 {"Scenery", "WagonSizeY"})
            ' Bind the target wagon to be >= the actual wagon. Since our distance
            '  formula uses their centers, if the target is < the actual wagon,
            '  we will always have a little X left to it (fudge factor).
            Dim ScaleByConverter As New ScaleByConverter
            ' Scaling by 1.001 keeps the target's diameter and height just above the wagon's.
            Bind(_wagonModel, CircularWagonModel.DiameterProperty, _wagonTargetModel, ScaleByConverter, 1.001, "Diameter")
            Bind(mtrVm, CircularWagonModel.HeightProperty, _wagonTargetModel, ScaleByConverter, 1.001, "Scenery", "WagonSizeY")

            Dim addConst As New AddConstantConverter()
            Dim divConv As New DivideByConverter()
            Bind(_wagonModel, CircularTrackModel.DiameterProperty, _trackModel, addConst, TRACK_OFFSET, "Diameter")
            ' Bind the selection bounds to the previous two.
            Bind(_trackModel, SelectionBoundsModel.WidthProperty, _selectionBounds, addConst, TRACK_OFFSET, "Diameter")
            Bind(_trackModel, SelectionBoundsModel.LengthProperty, _selectionBounds, addConst, TRACK_OFFSET, "Diameter")
            Bind(mtrVm, SelectionBoundsModel.HeightProperty, _selectionBounds, addConst, TRACK_OFFSET, "Scenery", "WagonSizeY")
            ' Bind the boundstriangle offset to be half it's size in the negative direction, so it
            '  will be centered on the track.
            Bind(_selectionBounds, SelectionBoundsModel.OffsetXProperty, _selectionBounds, divConv, -2, "Length")

            ' Bind the track model and wagon to the mtrVm.
            Bind(_trackModel, ModelBase.PositionOffsetProperty, _fwdLimitModel, divConv, 2, "Diameter")
            Bind(_trackModel, ModelBase.PositionOffsetProperty, _revLimitModel, divConv, 2, "Diameter")

            ' Bind the wagon's rotation and origin.
            Bind(mtrVm, ModelBase.RotationXProperty, Nothing, {"Scenery", "WagonOrientationX"})
            Bind(mtrVm, ModelBase.RotationYProperty, Nothing, {"Scenery", "WagonOrientationY"})
            Bind(mtrVm, ModelBase.RotationZProperty, Nothing, {"Scenery", "WagonOrientationZ"})
            Bind(mtrVm, ModelBase.OriginXProperty, Nothing, {"Scenery", "WagonOriginX"})
            Bind(mtrVm, ModelBase.OriginYProperty, Nothing, {"Scenery", "WagonOriginY"})
            Bind(mtrVm, ModelBase.OriginZProperty, Nothing, {"Scenery", "WagonOriginZ"})
            Bind(mtrVm, ModelBase.FillOpacityProperty, _trackModel, Nothing, {"Scenery", "Opacity"})
            ' Opacity goes to the same four parts as in PeriaktosModel, and there is no
            ' PeriaktosSides binding for the round wagon.
            Bind(mtrVm, ModelBase.FillOpacityProperty, _wagonModel, Nothing, {"Scenery", "Opacity"})

            Dim switchConverter As New MovementStatusToTargetVisibleConverter
            Bind(mtrVm.BackingMotor, WagonTargetVisibleProperty, Me, switchConverter, "CurrentMovement", "State")
            ' The arrow brush follows the target's own Fill here too, and the handler at the end
            ' of the class also sets it directly.
            Bind(_wagonTargetModel, CircularWagonModel.ArrowFillProperty, _wagonTargetModel, Nothing, "Fill")

            ' Bind the wagon's color to the mtrVm's color. The wagon model derives from
            '  buttonmodel which has a color property.
            Bind(mtrVm, CircularWagonModel.FillProperty, _wagonModel, Nothing, "StateColorBrush")

            ' Bind limit switch colors to the backing motor's faults.
            Dim grayOnFaultSwitch As New SwitchStateToBrushConverter
            Bind(mtrVm.BackingMotor, CircularWagonModel.FillProperty, _fwdLimitModel, grayOnFaultSwitch, "Faults", "FwdLimitSwitch")
            Bind(mtrVm.BackingMotor, CircularWagonModel.FillProperty, _revLimitModel, grayOnFaultSwitch, "Faults", "RevLimitSwitch")
            Bind(mtrVm, ModelBase.FillOpacityProperty, _fwdLimitModel, Nothing, "Scenery", "Opacity")
            Bind(mtrVm, ModelBase.FillOpacityProperty, _revLimitModel, Nothing, "Scenery", "Opacity")

            ' Bind the selection model's fill to the mtrvm.
            Dim selectedConverter As New SelectedBooleanToBrushConverter
            ' The selection fill is taken from IsSelected through the brush converter, the same as
            ' in PeriaktosModel.
            Bind(mtrVm, ModelBase.FillProperty, _selectionBounds, selectedConverter, "IsSelected")
        End Sub

        ''' <summary>
        ''' Clears the bindings on this group and the same six fixed parts as PeriaktosModel.
        ''' </summary>
        Protected Overrides Sub UnBindFromMotorViewModel()
            System.Windows.Data.BindingOperations.ClearAllBindings(Me)
            System.Windows.Data.BindingOperations.ClearAllBindings(_fwdLimitModel)
            System.Windows.Data.BindingOperations.ClearAllBindings(_revLimitModel)
            System.Windows.Data.BindingOperations.ClearAllBindings(_wagonModel)
            System.Windows.Data.BindingOperations.ClearAllBindings(_wagonTargetModel)
            System.Windows.Data.BindingOperations.ClearAllBindings(_trackModel)
            System.Windows.Data.BindingOperations.ClearAllBindings(_selectionBounds)
        End Sub

        ''' <summary>
        ''' Same spike wiring as PeriaktosModel: the angle comes from the spike's Value and the
        ''' clockwise flag, and the radius is half the track diameter.
        ''' </summary>
        Protected Overrides Sub AddSpike(spike As Spike)
            Dim newModel As New SpikeModel
            Dim mtrVm = CType(Data, MotorVM)
            newModel.Data = spike
            Dim rotConverter As New MotorPositionToTurntableRotationConverter()
            MultiBind(
                {"Value", BuildString("Scenery", "WagonRotationClockwise")},
                {spike, mtrVm},
                SpikeModel.RotationYProperty,
                newModel,
                rotConverter)
            Dim divConv As New DivideByConverter()
            Bind(_trackModel, ModelBase.PositionOffsetProperty, newModel, divConv, 2, "Diameter")
            Bind(mtrVm, SpikeModel.HeightProperty, newModel, Nothing, "Scenery", "WagonSizeY")
            Bind(Me, SpikeModel.StagehandProperty, newModel, Nothing, "Data")
            Bind(mtrVm, ModelBase.FillOpacityProperty, newModel, Nothing, "Scenery", "Opacity")

            _spikes.Add(newModel)
            _children.Add(newModel)
            Me.AddVisual3DChild(newModel)
            InvalidateModel()
        End Sub

        ''' <summary>
        ''' Only newValue matters: true gives the visible arrow brush and false the invisible one.
        ''' </summary>
        Protected Overrides Sub OnWagonTargetVisibilityChanged(oldValue As Boolean, newValue As Boolean)
            If newValue Then
                DirectCast(_wagonTargetModel, CircularWagonModel).ArrowFill = TARGET_VISIBLE_BRUSH
            Else
                DirectCast(_wagonTargetModel, CircularWagonModel).ArrowFill = TARGET_INVISIBLE_BRUSH
            End If
        End Sub
    End Class
End Namespace
