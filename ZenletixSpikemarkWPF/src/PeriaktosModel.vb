' Builds the 3D view of a rotating periaktos wagon for one motor: a circular track, forward and
' reverse limit markers, the live wagon, a target wagon, a preview wagon and a selection box. The
' constructor creates these children, and BindToMotor links their properties to the motor's data.
' Sizes feed each other in a chain: the wagon diameter sets the track diameter, and the track
' diameter sets the selection box and the radius of the limit and spike markers. UnBindFromMotor
' clears the bindings on the group and its fixed children. AddSpike adds a spike marker that is
' placed and bound the same way.
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media.Media3D

Public Class PeriaktosModel
  Inherits MotorModelGroupBase

  ''' <summary>
  ''' Added through AddConstantConverter at each step of the size chain. For example, a wagon
  ''' diameter of 2.0 gives a track of 2.375 and a selection box 2.75 wide and long; the box height
  ''' is the wagon height plus 0.375.
  ''' </summary>
  Private Const TRACK_OFFSET As Double = 0.375

  Public Sub New()
    _revLimitModel = New RevLimitModel
    _fwdLimitModel = New FwdLimitModel
    _trackModel = New CircularTrackModel
    _wagonModel = New PeriaktosWagonModel
    _wagonTargetModel = New PeriaktosWagonTargetModel
    _wagonPreviewModel = New PeriaktosWagonModel
    ' The preview and target wagons have no body fill. The target starts with the invisible arrow
    ' brush until OnWagonTargetVisibilityChanged sets it.
    _wagonPreviewModel.Fill = Nothing
    _wagonTargetModel.Fill = Nothing
    CType(_wagonTargetModel, PeriaktosWagonModel).ArrowFill = MotorModelGroupBase.TARGET_INVISIBLE_BRUSH
    _selectionBounds = New SelectionBoundsModel
    ' Each child goes into _children and is also added as a visual child, so both lists hold the
    ' same seven models.
    _children.Add(_revLimitModel)
    _children.Add(_fwdLimitModel)
    _children.Add(_trackModel)
    _children.Add(_wagonModel)
    _children.Add(_wagonTargetModel)
    _children.Add(_selectionBounds)
    _children.Add(_wagonPreviewModel)
    Me.AddVisual3DChild(_revLimitModel)
    Me.AddVisual3DChild(_fwdLimitModel)
    Me.AddVisual3DChild(_trackModel)
    Me.AddVisual3DChild(_wagonModel)
    Me.AddVisual3DChild(_wagonTargetModel)
    Me.AddVisual3DChild(_selectionBounds)
    Me.AddVisual3DChild(_wagonPreviewModel)
  End Sub

  Protected Overrides Sub BindToMotor(ByVal motor As Zenletix.SpikemarkCore.Motor)
    Dim TurntableRotationConverter As New Converters.MotorPositionToTurntableRotationConverter
    ' All three wagons share one rotation converter, which also reads the clockwise flag. The live
    ' wagon follows the motor's actual position, the target follows the current movement's
    ' position, and the preview follows this group's PreviewPosition.
    MultiBind({"Position.Value", "Scenery.WagonRotationClockwise"}, {motor, motor}, ModelBase.PositionOffsetProperty, _wagonModel, TurntableRotationConverter)
    MultiBind({"CurrentMovement.Position.Value", "Scenery.WagonRotationClockwise"}, {motor, motor}, ModelBase.PositionOffsetProperty, _wagonTargetModel, TurntableRotationConverter)
    MultiBind({"PreviewPosition", "Scenery.WagonRotationClockwise"}, {Me, motor}, ModelBase.PositionOffsetProperty, _wagonPreviewModel, TurntableRotationConverter)
    ' The limit markers take the raw MaxForward and MinReverse values as their Y rotation, with no
    ' turntable converter.
    Bind("Position.MaxForward", motor, FwdLimitModel.RotationYProperty, _fwdLimitModel)
    Bind("Position.MinReverse", motor, RevLimitModel.RotationYProperty, _revLimitModel)
    Dim WidthLengthDiameterConverter As New Converters.ReturnLargerConverter
    ' The diameter is the larger of the X and Z sizes. For example, X 3 and Z 4 give a diameter of
    ' 4.
    MultiBind({"Scenery.WagonSizeX", "Scenery.WagonSizeZ"}, motor, PeriaktosWagonModel.DiameterProperty, _wagonModel, WidthLengthDiameterConverter)
    MultiBind({"Scenery.WagonSizeX", "Scenery.WagonSizeZ"}, motor, PeriaktosWagonModel.DiameterProperty, _wagonPreviewModel, WidthLengthDiameterConverter)
    Bind("Scenery.WagonSizeY", motor, WagonModelBase.HeightProperty, _wagonModel)
    Bind("Scenery.WagonSizeY", motor, WagonModelBase.HeightProperty, _wagonPreviewModel)
    Dim TargetScaleConverter As New Converters.ScaleByConverter
    ' The target is scaled by 1.001, so a diameter of 4 becomes 4.004. Its surface then sits just
    ' outside the live wagon's instead of on it.
    Bind("Diameter", _wagonModel, PeriaktosWagonModel.DiameterProperty, _wagonTargetModel, TargetScaleConverter, 1.001)
    Bind("Scenery.WagonSizeY", motor, WagonModelBase.HeightProperty, _wagonTargetModel, TargetScaleConverter, 1.001)
    Dim ToTrackDiameterConverter As New Converters.AddConstantConverter, HalfLengthConverter As New Converters.DivideByConverter
    Bind("Diameter", _wagonModel, CircularTrackModel.DiameterProperty, _trackModel, ToTrackDiameterConverter, TRACK_OFFSET)
    Bind("Diameter", _trackModel, SelectionBoundsModel.WidthProperty, _selectionBounds, ToTrackDiameterConverter, TRACK_OFFSET)
    Bind("Diameter", _trackModel, SelectionBoundsModel.LengthProperty, _selectionBounds, ToTrackDiameterConverter, TRACK_OFFSET)
    Bind("Scenery.WagonSizeY", motor, SelectionBoundsModel.HeightProperty, _selectionBounds, ToTrackDiameterConverter, TRACK_OFFSET)
    ' Dividing by -2 moves the box left by half its length. For example, a length of 2.75 gives an
    ' OffsetX of -1.375.
    Bind("Length", _selectionBounds, SelectionBoundsModel.OffsetXProperty, _selectionBounds, HalfLengthConverter, -2)
    ' Halving the track diameter puts the limit markers at the track radius.
    Bind("Diameter", _trackModel, ModelBase.PositionOffsetProperty, _fwdLimitModel, HalfLengthConverter, 2)
    Bind("Diameter", _trackModel, ModelBase.PositionOffsetProperty, _revLimitModel, HalfLengthConverter, 2)
    ' The orientation and origin of the whole group come from the motor's scenery.
    Bind("Scenery.WagonOrientationX", motor, MotorModelGroupBase.RotationXProperty)
    Bind("Scenery.WagonOrientationY", motor, MotorModelGroupBase.RotationYProperty)
    Bind("Scenery.WagonOrientationZ", motor, MotorModelGroupBase.RotationZProperty)
    Bind("Scenery.WagonOriginX", motor, MotorModelGroupBase.OriginXProperty)
    Bind("Scenery.WagonOriginY", motor, MotorModelGroupBase.OriginYProperty)
    Bind("Scenery.WagonOriginZ", motor, MotorModelGroupBase.OriginZProperty)
    Bind("Scenery.PeriaktosSides", motor, PeriaktosWagonModel.SidesProperty, _wagonModel)
    Bind("Scenery.PeriaktosSides", motor, PeriaktosWagonModel.SidesProperty, _wagonPreviewModel)

    Dim MovementStatusToVisibilityConverter As New Converters.MovementStatusToTargetVisibleConverter
    ' The target is shown or hidden from the movement status and preview mode. A change here
    ' reaches OnWagonTargetVisibilityChanged, which swaps the target's arrow brush.
    MultiBind({"CurrentMovement.Status", "IsPreviewMode"}, {motor, Me}, MotorModelGroupBase.WagonTargetVisibleProperty, Me, MovementStatusToVisibilityConverter)
    Dim MotorStateToBrushConverter As New Converters.MotorStateToBrushConverter
    MultiBind({"MotorState", "IsPreviewMode"}, {motor, Me}, ModelBase.FillProperty, _wagonModel, MotorStateToBrushConverter)
    Dim SwitchStateToBrushConverter As New Converters.SwitchStateToBrushConverter
    Bind("Faults.FwdLimitSwitch", motor, ModelBase.FillProperty, _fwdLimitModel, SwitchStateToBrushConverter)
    Bind("Faults.RevLimitSwitch", motor, ModelBase.FillProperty, _revLimitModel, SwitchStateToBrushConverter)
    Dim SelectedToBrushConverter As New Converters.SelectedToBrushConverter
    ' The converter gets this group's Data as its parameter, so the box is coloured by whether the
    ' show's selected stagehand matches this motor.
    Bind("SelectedStagehand", Zenletix.SpikemarkCore.Show.Instance, ModelBase.FillProperty, _selectionBounds, SelectedToBrushConverter, Data)
    Dim IsPreviewToArrowFillConverter As New Converters.IsPreviewToArrowFillConverter
    ' The parameters False and True give the live and preview arrows opposite fills for the same
    ' preview mode.
    Bind("IsPreviewMode", Me, PeriaktosWagonModel.ArrowFillProperty, _wagonModel, IsPreviewToArrowFillConverter, False)
    Bind("IsPreviewMode", Me, PeriaktosWagonModel.ArrowFillProperty, _wagonPreviewModel, IsPreviewToArrowFillConverter, True)
    Bind("Fill", _wagonTargetModel, PeriaktosWagonModel.ArrowFillProperty, _wagonTargetModel)
  End Sub

  Protected Overrides Sub UnBindFromMotor()
    ' Clears the group itself and the seven models made in the constructor.
    BindingOperations.ClearAllBindings(Me)
    BindingOperations.ClearAllBindings(_fwdLimitModel)
    BindingOperations.ClearAllBindings(_revLimitModel)
    BindingOperations.ClearAllBindings(_wagonModel)
    BindingOperations.ClearAllBindings(_wagonTargetModel)
    BindingOperations.ClearAllBindings(_wagonPreviewModel)
    BindingOperations.ClearAllBindings(_trackModel)
    BindingOperations.ClearAllBindings(_selectionBounds)
  End Sub

  Protected Overrides Sub OnWagonTargetVisibilityChanged(ByVal oldValue As Boolean, ByVal newValue As Boolean)
    If newValue Then
      CType(_wagonTargetModel, PeriaktosWagonModel).ArrowFill = MotorModelGroupBase.TARGET_VISIBLE_BRUSH
    Else
      CType(_wagonTargetModel, PeriaktosWagonModel).ArrowFill = MotorModelGroupBase.TARGET_INVISIBLE_BRUSH
    End If
  End Sub

  ''' <summary>
  ''' Runs the base handling first, then builds the spike marker.
  ''' </summary>
  Protected Overrides Sub AddSpike(ByVal spike As Zenletix.SpikemarkCore.Spike)
    MyBase.AddSpike(spike)
    Dim SpikeModel As New SpikeModel
    ' Data is this group's bound motor. The spike's rotation uses the motor's clockwise flag and
    ' its height uses the motor's wagon height.
    Dim motor As Zenletix.SpikemarkCore.Motor = Data
    SpikeModel.Data = spike
    Dim SpikeRotationConverter As New Converters.MotorPositionToTurntableRotationConverter
    MultiBind({"Value", "Scenery.WagonRotationClockwise"}, {spike, motor}, SpikeModel.RotationYProperty, SpikeModel, SpikeRotationConverter)
    ' Like the limit markers, the spike sits at the track radius.
    Bind("Diameter", _trackModel, ModelBase.PositionOffsetProperty, SpikeModel, New Converters.DivideByConverter, 2)
    Bind("Scenery.WagonSizeY", motor, SpikeModel.HeightProperty, SpikeModel)
    ' The spike takes the stagehand, preview cue and preview mode from this group, so it follows
    ' the group when these change.
    Bind("Data", Me, SpikeModel.StagehandProperty, SpikeModel)
    Bind("PreviewCue", Me, SpikeModel.PreviewCueProperty, SpikeModel)
    Bind("IsPreviewMode", Me, ModelBase.IsPreviewModeProperty, SpikeModel)
    _spikes.Add(SpikeModel)
    _children.Add(SpikeModel)
    Me.AddVisual3DChild(SpikeModel)
    ' Called after the spike joins both child lists, so the model is rebuilt with it included.
    InvalidateModel()
  End Sub

End Class
