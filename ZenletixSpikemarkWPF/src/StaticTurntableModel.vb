' Draws a stationary turntable in 3D from these parts: two limit markers, a circular track, a
' wagon, a target wagon and a selection box. BindToMotorViewModel ties their sizes, rotations,
' colours and visibility to the motor view model and its backing motor through converters. Sizes
' cascade from the wagon diameter to the track and then to the selection bounds. RebindPreviewMove
' drives the wagon's rotation from the motor's final move in the preset sequence.
' UnBindFromMotorViewModel clears every binding on the model and on all six parts.
Imports System.Windows.Data
Imports Zenletix.SpikemarkCore.Persistence.V2
Imports Zenletix.SpikemarkWPF.Converters
Imports Zenletix.SpikemarkWPF.Controls.Model_Parts.Base_Classes

Public Class StaticTurntableModel
    Inherits StationaryMotorModelBase

    ''' <summary>
    ''' The preset sequence must be set here, because RebindPreviewMove does nothing while it is
    ''' Nothing.
    ''' </summary>
    Public Sub New(seq As SpikemarkCore.PresetSequence)
        Me.PresetSequence = seq
        _revLimitModel = New RevLimitModel
        _fwdLimitModel = New FwdLimitModel
        _trackModel = New CircularTrackModel
        _wagonModel = New CircularWagonModel
        _wagonTargetModel = New CircularWagonTargetModel
        _selectionBounds = New SelectionBoundsModel

        ' The target wagon is created and styled but not added to _children or the visual
        ' children; it exists here only as a binding source and target.
        _wagonTargetModel.Fill = Nothing
        _wagonModel.Fill = STATIC_BRUSH
        DirectCast(_wagonTargetModel, CircularWagonModel).ArrowFill = TARGET_INVISIBLE_BRUSH

        ' Five parts go into _children and into the visual children in the same order, so both
        ' lists stay in step.
        _children.Add(_revLimitModel)
        _children.Add(_fwdLimitModel)
        _children.Add(_trackModel)
        _children.Add(_wagonModel)
        _children.Add(_selectionBounds)

        Me.AddVisual3DChild(_revLimitModel)
        Me.AddVisual3DChild(_fwdLimitModel)
        Me.AddVisual3DChild(_trackModel)
        Me.AddVisual3DChild(_wagonModel)
        Me.AddVisual3DChild(_selectionBounds)
    End Sub

    ''' <summary>
    ''' Passed as the converter parameter each time the track or bounds size is derived from the
    ''' wagon or track.
    ''' </summary>
    Const TRACK_OFFSET = 0.375
    Protected Overrides Sub BindToMotorViewModel(mtrVm As ViewModels.Stagehands.MotorVM)
        ' Both limit markers rotate about Y from the motor's MaxForward and MinReverse positions,
        ' while the model as a whole takes its Y rotation from the scenery orientation below.
        Me.Bind(mtrVm.BackingMotor, ModelBase.RotationYProperty, _fwdLimitModel, Nothing, "Position", "MaxForward")
        Me.Bind(mtrVm.BackingMotor, ModelBase.RotationYProperty, _revLimitModel, Nothing, "Position", "MinReverse")
        ' The wagon diameter is fed by both WagonSizeX and WagonSizeZ, so a change to either
        ' re-evaluates it.
        Me.MultiBind({BindableModelBase.BuildString({"Scenery", "WagonSizeX"}), BindableModelBase.BuildString({"Scenery", "WagonSizeZ"})},
                     mtrVm.BackingMotor, CircularWagonModel.DiameterProperty, _wagonModel, New ReturnLargerConverter)
        Me.Bind(mtrVm, WagonModelBase.HeightProperty, _wagonModel, Nothing, "Scenery", "WagonSizeY")
        Dim scale101 As New ScaleByConverter
        ' The target wagon follows the wagon's diameter and height with parameter 1.001, the same
        ' converter instance serving both bindings.
        Me.Bind(_wagonModel, CircularWagonModel.DiameterProperty, _wagonTargetModel, scale101, 1.001, "Diameter")
        Me.Bind(mtrVm, WagonModelBase.HeightProperty, _wagonTargetModel, scale101, 1.001, "Scenery", "WagonSizeY")

        Dim addConst As New AddConstantConverter
        Dim divBy2Conv As New DivideByConverter
        ' Sizes chain in this order: wagon Diameter, then track Diameter, then bounds Width and
        ' Length, then bounds OffsetX. For example, a change to WagonSizeX reaches all of them.
        Me.Bind(_wagonModel, CircularTrackModel.DiameterProperty, _trackModel, addConst, TRACK_OFFSET, "Diameter")
        Me.Bind(_trackModel, SelectionBoundsModel.WidthProperty, _selectionBounds, addConst, TRACK_OFFSET, "Diameter")
        Me.Bind(_trackModel, SelectionBoundsModel.LengthProperty, _selectionBounds, addConst, TRACK_OFFSET, "Diameter")
        Me.Bind(mtrVm, SelectionBoundsModel.HeightProperty, _selectionBounds, addConst, TRACK_OFFSET, "Scenery", "WagonSizeY")
        ' The bounds feed their own Length into their OffsetX, so the offset updates whenever the
        ' Length binding changes it.
        Me.Bind(_selectionBounds, SelectionBoundsModel.OffsetXProperty, _selectionBounds, divBy2Conv, -2, "Length")

        ' Both limit markers take PositionOffset from the track diameter with the same parameter
        ' 2, so they move together when the track resizes.
        Me.Bind(_trackModel, ModelBase.PositionOffsetProperty, _fwdLimitModel, divBy2Conv, 2, "Diameter")
        Me.Bind(_trackModel, ModelBase.PositionOffsetProperty, _revLimitModel, divBy2Conv, 2, "Diameter")

        Me.Bind(mtrVm, ModelBase.RotationXProperty, Nothing, "Scenery", "WagonOrientationX")
        Me.Bind(mtrVm, ModelBase.RotationYProperty, Nothing, "Scenery", "WagonOrientationY")
        Me.Bind(mtrVm, ModelBase.RotationZProperty, Nothing, "Scenery", "WagonOrientationZ")

        Me.Bind(mtrVm, ModelBase.OriginXProperty, Nothing, "Scenery", "WagonOriginX")
        Me.Bind(mtrVm, ModelBase.OriginYProperty, Nothing, "Scenery", "WagonOriginY")
        Me.Bind(mtrVm, ModelBase.OriginZProperty, Nothing, "Scenery", "WagonOriginZ")
        Dim mvToWTVConv As New MovementStatusToTargetVisibleConverter
        ' Target visibility is set on this model itself, from the backing motor's current movement
        ' state.
        Me.Bind(mtrVm.BackingMotor, MotorVMModelGroupBase.WagonTargetVisibleProperty, Me, mvToWTVConv, "CurrentMovement", "State")

        Dim switchToBrushConverter As New SwitchStateToBrushConverter
        ' Each limit marker's colour follows its own fault switch, forward and reverse separately.
        Me.Bind(mtrVm.BackingMotor, ModelBase.FillProperty, _fwdLimitModel, switchToBrushConverter, "Faults", "FwdLimitSwitch")
        Me.Bind(mtrVm.BackingMotor, ModelBase.FillProperty, _revLimitModel, switchToBrushConverter, "Faults", "RevLimitSwitch")

        ' Once bound, the target's ArrowFill follows its Fill instead of keeping the brush set in
        ' the constructor.
        Me.Bind(_wagonTargetModel, CircularWagonModel.ArrowFillProperty, _wagonTargetModel, Nothing, "Fill")

        Dim selectedToBrushConv As New SelectedBooleanToBrushConverter
        Me.Bind(mtrVm, ModelBase.FillProperty, _selectionBounds, selectedToBrushConv, "IsSelected")

        ' Runs last so the wagon position binding is made after all the size and orientation
        ' bindings.
        RebindPreviewMove()
    End Sub

    ''' <summary>
    ''' The target wagon is cleared along with the visual parts, because it carries bindings too.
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

    Protected Overrides Sub RebindPreviewMove()
        ' Without a sequence or bound data there is no final move to show, so the wagon position
        ' binding is left as it was.
        If Me.PresetSequence IsNot Nothing AndAlso Me.Data IsNot Nothing Then
            ' The old position binding is removed first, so a repeated call swaps in a binding for
            ' the current final move instead of keeping a stale one.
            BindingOperations.ClearBinding(_wagonModel, ModelBase.PositionOffsetProperty)

            Dim mtrVm = DirectCast(Me.Data, ViewModels.Stagehands.MotorVM)
            ' FinalMove is the motor's last move up to the sequence's last cue. It and the view
            ' model then feed Position.Value and WagonRotationClockwise into the wagon's
            ' PositionOffset.
            Me.FinalMove = PresetSequence.GetMotorsLastMove(mtrVm.BackingMotor, PresetSequence.LastCue)
            'NOTE: at this point we dont necesarily know whether the last movement in the cue will even try to acutate here...subsequent condition check of machine type
            Me.MultiBind({BindableModelBase.BuildString({"Position", "Value"}), BindableModelBase.BuildString({"Scenery", "WagonRotationClockwise"})},
                         {Me.FinalMove, mtrVm}, ModelBase.PositionOffsetProperty, Me._wagonModel, New MotorPositionToTurntableRotationConverter)
        End If
    End Sub

    ''' <summary>
    ''' Spikes passed in produce no visual on this model.
    ''' </summary>
    Protected Overrides Sub AddSpike(spike As SpikemarkCore.Spikes.Spike)
    End Sub

End Class
