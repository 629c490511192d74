' Assembles the 3D view of a turntable motor from child models: a track, live, target and preview
' wagons, forward and reverse limit markers, a selection box, and one spike model per spike. The
' constructor creates and registers the fixed children. BindToMotor then wires their rotation,
' sizes, offsets and brushes to the motor, its Scenery and this group through bindings and
' converters, and UnBindFromMotor clears those bindings again. AddSpike adds a bound SpikeModel
' for each spike and records it, so that its bindings get cleared too. Most sizes derive from the
' wagon diameter.
Imports System.Windows
Imports System.Windows.Data
Imports Zenletix.SpikemarkCore
Imports System.Windows.Media.Media3D
Imports Petzold.Media3D
Public Class TurntableModel
    Inherits MotorModelGroupBase

    ''' <summary>
    ''' Added to the wagon diameter to get the track diameter, and again to the track diameter and
    ''' wagon height to size the selection box.
    ''' </summary>
    Private Const TRACK_OFFSET As Double = 0.375

    Sub New()
        MyBase.New

        Me._revLimitModel = New RevLimitModel()
        Me._fwdLimitModel = New FwdLimitModel()

        Me._trackModel = New CircularTrackModel()
        Me._wagonModel = New CircularWagonModel()
        Me._wagonTargetModel = New CircularWagonTargetModel()
        Me._wagonPreviewModel = New CircularWagonModel()

        ' The preview and target wagons start with no body fill; the target shows only its arrow,
        ' which starts with the invisible brush.
        Me._wagonPreviewModel.Fill = Nothing
        Me._wagonTargetModel.Fill = Nothing
        CType(Me._wagonTargetModel, CircularWagonModel).ArrowFill = TARGET_INVISIBLE_BRUSH

        Me._selectionBounds = New SelectionBoundsModel()

        ' Each child goes both into _children and into the visual children; leaving out either
        ' call drops the child from that collection.
        Me._children.Add(Me._revLimitModel)
        Me._children.Add(Me._fwdLimitModel)
        Me._children.Add(Me._trackModel)
        Me._children.Add(Me._wagonModel)
        Me._children.Add(Me._wagonTargetModel)
        Me._children.Add(Me._selectionBounds)
        Me._children.Add(Me._wagonPreviewModel)

        MyBase.AddVisual3DChild(Me._revLimitModel)
        MyBase.AddVisual3DChild(Me._fwdLimitModel)
        MyBase.AddVisual3DChild(Me._trackModel)
        MyBase.AddVisual3DChild(Me._wagonModel)
        MyBase.AddVisual3DChild(Me._wagonTargetModel)
        MyBase.AddVisual3DChild(Me._selectionBounds)
        MyBase.AddVisual3DChild(Me._wagonPreviewModel)
    End Sub

    Protected Overrides Sub BindToMotor(motor As Motor)

        ' One converter instance is shared by the three wagon bindings, so the live, target and
        ' preview rotations use the same mapping from position and the clockwise flag.
        Dim motorPositionToTurntableRotationConverter As Zenletix.SpikemarkWPF.Converters.MotorPositionToTurntableRotationConverter = New Zenletix.SpikemarkWPF.Converters.MotorPositionToTurntableRotationConverter()


        MultiBind(New String() {"Position.Value", "Scenery.WagonRotationClockwise"},
                              New Object() {motor, motor},
                              ModelBase.PositionOffsetProperty, Me._wagonModel, motorPositionToTurntableRotationConverter)

        ' The target wagon follows the current movement's destination, while the preview wagon
        ' follows this group's own PreviewPosition rather than a motor value.
        MultiBind(New String() {"CurrentMovement.Position.Value", "Scenery.WagonRotationClockwise"},
                               New Object() {motor, motor},
                               ModelBase.PositionOffsetProperty,
                               Me._wagonTargetModel,
                               motorPositionToTurntableRotationConverter)
        MultiBind(New String() {"PreviewPosition", "Scenery.WagonRotationClockwise"},
                              New Object() {Me, motor}, ModelBase.PositionOffsetProperty, Me._wagonPreviewModel, motorPositionToTurntableRotationConverter)

        ' Limit markers take the raw MaxForward and MinReverse values as RotationY with no
        ' converter, unlike the wagons.
        Bind("Position.MaxForward", motor, FwdLimitModel.RotationYProperty, Me._fwdLimitModel, Nothing)
        Bind("Position.MinReverse", motor, RevLimitModel.RotationYProperty, Me._revLimitModel, Nothing)

        Dim returnLarger As Zenletix.SpikemarkWPF.Converters.ReturnLargerConverter = New Zenletix.SpikemarkWPF.Converters.ReturnLargerConverter()
        ' Round wagons use the larger of the X and Z sizes as their diameter; for example,
        ' WagonSizeX 2 and WagonSizeZ 3 give a diameter of 3.
        MultiBind(New String() {"Scenery.WagonSizeX", "Scenery.WagonSizeZ"},
                           motor, CircularWagonModel.DiameterProperty, Me._wagonModel, returnLarger)
        MultiBind(New String() {"Scenery.WagonSizeX", "Scenery.WagonSizeZ"},
                              motor, CircularWagonModel.DiameterProperty, Me._wagonPreviewModel, returnLarger)
        Bind("Scenery.WagonSizeY", motor, WagonModelBase.HeightProperty, Me._wagonModel, Nothing)
        Bind("Scenery.WagonSizeY", motor, WagonModelBase.HeightProperty, Me._wagonPreviewModel, Nothing)

        Dim sf As Zenletix.SpikemarkWPF.Converters.ScaleByConverter = New Zenletix.SpikemarkWPF.Converters.ScaleByConverter()

        ' The target wagon is bound to the live wagon's Diameter and scaled by 1.001 in both
        ' diameter and height, so it sits just outside the live wagon's surface.
        Bind("Diameter", Me._wagonModel, CircularWagonModel.DiameterProperty, Me._wagonTargetModel, sf, 1.001)
        Bind("Scenery.WagonSizeY", motor, WagonModelBase.HeightProperty, Me._wagonTargetModel, sf, 1.001)

        Dim af As Zenletix.SpikemarkWPF.Converters.AddConstantConverter = New Zenletix.SpikemarkWPF.Converters.AddConstantConverter()
        Dim dv As Zenletix.SpikemarkWPF.Converters.DivideByConverter = New Zenletix.SpikemarkWPF.Converters.DivideByConverter()

        ' Size chain from the wagon diameter: with a diameter of 3, the track becomes 3.375. The
        ' selection box becomes 3.75 wide and long, with a height of WagonSizeY plus 0.375. Its
        ' OffsetX is its own length divided by -2, here -1.875.
        Bind("Diameter", Me._wagonModel, CircularTrackModel.DiameterProperty, Me._trackModel, af, TRACK_OFFSET)
        Bind("Diameter", Me._trackModel, SelectionBoundsModel.WidthProperty, Me._selectionBounds, af, TRACK_OFFSET)
        Bind("Diameter", Me._trackModel, SelectionBoundsModel.LengthProperty, Me._selectionBounds, af, TRACK_OFFSET)
        Bind("Scenery.WagonSizeY", motor, SelectionBoundsModel.HeightProperty, Me._selectionBounds, af, TRACK_OFFSET)
        Bind("Length", Me._selectionBounds, SelectionBoundsModel.OffsetXProperty, Me._selectionBounds, dv, -2)

        ' Limit markers sit at half the track diameter, 1.6875 for a 3.375 track, the same radius
        ' that AddSpike gives each spike.
        Bind("Diameter", Me._trackModel, ModelBase.PositionOffsetProperty, Me._fwdLimitModel, dv, 2)
        Bind("Diameter", Me._trackModel, ModelBase.PositionOffsetProperty, Me._revLimitModel, dv, 2)

        ' Orientation and origin come straight from Scenery onto this group's own rotation and
        ' origin properties.
        Bind("Scenery.WagonOrientationX", motor, RotationXProperty, Nothing)
        Bind("Scenery.WagonOrientationY", motor, RotationYProperty, Nothing)
        Bind("Scenery.WagonOrientationZ", motor, RotationZProperty, Nothing)

        Bind("Scenery.WagonOriginX", motor, OriginXProperty, Nothing)
        Bind("Scenery.WagonOriginY", motor, OriginYProperty, Nothing)
        Bind("Scenery.WagonOriginZ", motor, OriginZProperty, Nothing)

        Dim targetConverter As Zenletix.SpikemarkWPF.Converters.MovementStatusToTargetVisibleConverter = New Zenletix.SpikemarkWPF.Converters.MovementStatusToTargetVisibleConverter()
        ' Whether the target shows depends on the current movement's status together with preview
        ' mode.
        MultiBind(New String() {"CurrentMovement.Status", "IsPreviewMode"}, New Object() {motor, Me}, WagonTargetVisibleProperty, Me, targetConverter)

        Dim stc As Zenletix.SpikemarkWPF.Converters.MotorStateToBrushConverter = New Zenletix.SpikemarkWPF.Converters.MotorStateToBrushConverter()
        MultiBind(New String() {"MotorState", "IsPreviewMode"}, New Object() {motor, Me}, ModelBase.FillProperty, Me._wagonModel, stc)

        Dim ssc As Zenletix.SpikemarkWPF.Converters.SwitchStateToBrushConverter = New Zenletix.SpikemarkWPF.Converters.SwitchStateToBrushConverter()
        Bind("Faults.FwdLimitSwitch", motor, ModelBase.FillProperty, Me._fwdLimitModel, ssc)
        Bind("Faults.RevLimitSwitch", motor, ModelBase.FillProperty, Me._revLimitModel, ssc)

        Dim css As Zenletix.SpikemarkWPF.Converters.SelectedToBrushConverter = New Zenletix.SpikemarkWPF.Converters.SelectedToBrushConverter()
        ' Show.Instance.SelectedStagehand is compared against this group's Data, passed as the
        ' converter parameter, to colour the selection box.
        Bind("SelectedStagehand", Show.Instance, ModelBase.FillProperty, Me._selectionBounds, css, Data)

        Dim pttoaf As Zenletix.SpikemarkWPF.Converters.IsPreviewToArrowFillConverter = New Zenletix.SpikemarkWPF.Converters.IsPreviewToArrowFillConverter()
        ' The same converter gets opposite parameters, False for the live wagon and True for the
        ' preview wagon, so the two arrows get opposite fills in a given preview mode.
        Bind("IsPreviewMode", Me, CircularWagonModel.ArrowFillProperty, Me._wagonModel, pttoaf, False)
        Bind("IsPreviewMode", Me, CircularWagonModel.ArrowFillProperty, Me._wagonPreviewModel, pttoaf, True)

        Bind("Fill", Me._wagonTargetModel, CircularWagonModel.ArrowFillProperty, Me._wagonTargetModel, Nothing)
        ' Called directly so the target arrow brush matches the current WagonTargetVisible value
        ' right after binding.
        OnWagonTargetVisibilityChanged(False, CBool(Me.GetValue(WagonTargetVisibleProperty)))

    End Sub
    ''' <summary>
    ''' Clears bindings on the group, on each fixed child and on every spike in _spikes, so a later
    ''' BindToMotor starts with no bindings left over.
    ''' </summary>
    Protected Overrides Sub UnBindFromMotor()
        BindingOperations.ClearAllBindings(Me)
        BindingOperations.ClearAllBindings(Me._fwdLimitModel)
        BindingOperations.ClearAllBindings(Me._revLimitModel)
        BindingOperations.ClearAllBindings(Me._wagonModel)
        BindingOperations.ClearAllBindings(Me._wagonTargetModel)
        BindingOperations.ClearAllBindings(Me._wagonPreviewModel)
        BindingOperations.ClearAllBindings(Me._trackModel)
        BindingOperations.ClearAllBindings(Me._selectionBounds)
        For Each spikeModel As SpikeModel In Me._spikes
            BindingOperations.ClearAllBindings(spikeModel)
        Next
    End Sub

    ''' <summary>
    ''' Shows or hides the target only by swapping its arrow brush, since the target wagon is
    ''' created with no body fill.
    ''' </summary>
    Protected Overrides Sub OnWagonTargetVisibilityChanged(oldValue As Boolean, newValue As Boolean)
        If newValue Then
            CType(Me._wagonTargetModel, CircularWagonModel).ArrowFill = TARGET_VISIBLE_BRUSH
        Else
            CType(Me._wagonTargetModel, CircularWagonModel).ArrowFill = TARGET_INVISIBLE_BRUSH
        End If
    End Sub


    ''' <summary>
    ''' Each spike gets its own SpikeModel, bound to the spike's Value and the motor's clockwise
    ''' flag through the same converter type as the wagons. A spike therefore stands at the angle
    ''' the wagon reaches for that position.
    ''' </summary>
    Protected Overloads Overrides Sub AddSpike(spike As Spike)
        MyBase.AddSpike(spike)

        Dim model As SpikeModel = New SpikeModel()
        Dim stageMotor As Motor = CType(Me.Data, Motor)
        model.Data = spike
        Dim motorPositionToTurntableRotationConverter As Zenletix.SpikemarkWPF.Converters.MotorPositionToTurntableRotationConverter = New Zenletix.SpikemarkWPF.Converters.MotorPositionToTurntableRotationConverter()


        MultiBind(New String() {"Value", "Scenery.WagonRotationClockwise"},
                              New Object() {spike, stageMotor},
                              SpikeModel.RotationYProperty, model, motorPositionToTurntableRotationConverter)


        Dim dv As Zenletix.SpikemarkWPF.Converters.DivideByConverter = New Zenletix.SpikemarkWPF.Converters.DivideByConverter()
        Bind("Diameter", Me._trackModel, ModelBase.PositionOffsetProperty, model, dv, 2)
        ' Height follows WagonSizeY, so the pole's top sits HEIGHT_ADDITION above the wagon
        ' height.
        Bind("Scenery.WagonSizeY", stageMotor, SpikeModel.HeightProperty, model, Nothing)

        ' Stagehand is this group's Data; SpikeModel's click handler uses it to find the movement
        ' for PreviewCue.
        Bind("Data", Me, SpikeModel.StagehandProperty, model, Nothing)
        Bind("PreviewCue", Me, SpikeModel.PreviewCueProperty, model, Nothing)
        Bind("IsPreviewMode", Me, ModelBase.IsPreviewModeProperty, model, Nothing)

        ' Recording the model in _spikes lets UnBindFromMotor clear its bindings later.
        Me._spikes.Add(model)
        Me._children.Add(model)
        Me.AddVisual3DChild(model)
        Me.InvalidateModel()
    End Sub

End Class
