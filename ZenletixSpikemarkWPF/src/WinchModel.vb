' Builds the 3D view of a winch-driven motor: reverse and forward limit markers, a straight track,
' the wagon, a target wagon, a preview wagon and a selection box. The constructor creates these
' parts and registers each one in two places. BindToMotor then links their offsets, sizes,
' orientation and fills to the motor's data through converters. AddSpike adds one model per spike,
' bound to the same position conversion as the wagon, so spikes line up on the track.
Imports System.Windows.Media.Effects
Imports Zenletix.SpikemarkCore
Imports System.Windows.Media.Media3D
Imports Zenletix.SpikemarkWPF.Converters
Imports System.Windows.Data

Public Class WinchModel
	Inherits MotorModelGroupBase

	''' <summary>
	''' Each part is added to _children and also passed to AddVisual3DChild, and the two lists stay
	''' in the same order. Any new part needs both calls.
	''' </summary>
	Public Sub New()
		' set-up models
		_revLimitModel = New RevLimitModel
		_fwdLimitModel = New FwdLimitModel
		_trackModel = New StraightTrackModel
		_wagonModel = New RectangularWagonModel
		_wagonTargetModel = New RectangularWagonModel
		_wagonPreviewModel = New RectangularWagonModel
		' Fill is cleared here, and BindToMotor never binds a fill for the preview wagon.
		_wagonPreviewModel.Fill = Nothing

		' Set Fills
		_wagonTargetModel.Fill = TARGET_INVISIBLE_BRUSH

		_selectionBounds = New SelectionBoundsModel

		' add children
		_children.Add(_revLimitModel)
		_children.Add(_fwdLimitModel)
		_children.Add(_trackModel)
		_children.Add(_wagonModel)
		_children.Add(_wagonTargetModel)
		_children.Add(_selectionBounds)
		_children.Add(_wagonPreviewModel)

		' Notify WPF of children
		AddVisual3DChild(_revLimitModel)
		AddVisual3DChild(_fwdLimitModel)
		AddVisual3DChild(_trackModel)
		AddVisual3DChild(_wagonModel)
		AddVisual3DChild(_wagonTargetModel)
		AddVisual3DChild(_selectionBounds)
		AddVisual3DChild(_wagonPreviewModel)
	End Sub

#Region "binding to motor"
	''' <summary>
	''' bind models to motor
	''' </summary>
	Protected Overrides Sub BindToMotor(motor As Motor)
		' specific bindings to other models
		Dim motorPosToOffset As New MotorPositionToOffsetConverter
		Dim motorToCurrentOffset As New MotorToCurrentOffsetConverter
		' The wagon, target and preview wagons all use one converter, which turns a position plus
		' MinReverse and Units into an offset along the track. They differ only in which position
		' value they read.
		MultiBind(New String() {"Position.Value", "Position.MinReverse", "Position.Units"}, motor, PositionOffsetProperty, _wagonModel, motorPosToOffset)
		MultiBind(New String() {"CurrentMovement.Position.Value", "Position.MinReverse", "Position.Units"}, motor, PositionOffsetProperty, _wagonTargetModel, motorPosToOffset)
		' The source array pairs each path with its own source: PreviewPosition is read from this
		' model, while the other two paths are read from the motor.
		MultiBind(New String() {"PreviewPosition", "Position.MinReverse", "Position.Units"}, New Object() {Me, motor, motor}, PositionOffsetProperty, _wagonPreviewModel, motorPosToOffset)

		Dim motorLimitToOffset As New MotorLimitsToLimitOffsetConverter
		' The same four inputs drive the forward limit offset, the track length and the selection
		' box length, so the box always spans exactly the track.
		MultiBind(New String() {"Position.MaxForward", "Position.MinReverse", "Position.Units", "Scenery.WagonSizeX"}, motor, PositionOffsetProperty, _fwdLimitModel, motorLimitToOffset)
		MultiBind(New String() {"Position.MaxForward", "Position.MinReverse", "Position.Units", "Scenery.WagonSizeX"}, motor, StraightTrackModel.LengthProperty, _trackModel, motorLimitToOffset)
		MultiBind(New String() {"Position.MaxForward", "Position.MinReverse", "Position.Units", "Scenery.WagonSizeX"}, motor, SelectionBoundsModel.LengthProperty, _selectionBounds, motorLimitToOffset)

		' bind to motor
		Bind("Scenery.WagonSizeX", motor, WagonModelBase.LengthProperty, _wagonModel)
		Bind("Scenery.WagonSizeY", motor, WagonModelBase.HeightProperty, _wagonModel)
		Bind("Scenery.WagonSizeZ", motor, WagonModelBase.WidthProperty, _wagonModel)
		Bind("Scenery.WagonSizeX", motor, WagonModelBase.LengthProperty, _wagonPreviewModel)
		Bind("Scenery.WagonSizeY", motor, WagonModelBase.HeightProperty, _wagonPreviewModel)
		Bind("Scenery.WagonSizeZ", motor, WagonModelBase.WidthProperty, _wagonPreviewModel)

		Bind("Scenery.WagonSizeY", motor, SelectionBoundsModel.HeightProperty, _selectionBounds)
		Bind("Scenery.WagonSizeZ", motor, SelectionBoundsModel.WidthProperty, _selectionBounds)

		Dim s As New ScaleByConverter
		' The target wagon is scaled by 1.001, so a 2.0 wagon length becomes 2.002 and its faces
		' sit just outside the real wagon's.
		Bind("Scenery.WagonSizeX", motor, WagonModelBase.LengthProperty, _wagonTargetModel, s, 1.001)
		Bind("Scenery.WagonSizeY", motor, WagonModelBase.HeightProperty, _wagonTargetModel, s, 1.001)
		Bind("Scenery.WagonSizeZ", motor, WagonModelBase.WidthProperty, _wagonTargetModel, s, 1.001)

		' Orientation and origin are bound on the whole group, so every part moves and rotates
		' together.
		Bind("Scenery.WagonOrientationX", motor, RotationXProperty)
		Bind("Scenery.WagonOrientationY", motor, RotationYProperty)
		Bind("Scenery.WagonOrientationZ", motor, RotationZProperty)
		Bind("Scenery.WagonOriginX", motor, OriginXProperty)
		Bind("Scenery.WagonOriginY", motor, OriginYProperty)
		Bind("Scenery.WagonOriginZ", motor, OriginZProperty)

		' bind models to this
		Dim movementStatusToVisible As New MovementStatusToTargetVisibleConverter
		' The target wagon's visibility depends on both the current movement status and whether
		' preview mode is on.
		MultiBind(New String() {"CurrentMovement.Status", "IsPreviewMode"}, New Object() {motor, Me}, WagonTargetVisibleProperty, Me, movementStatusToVisible)

		' bind models to motor
		Dim stateToBrush As New MotorStateToBrushConverter
		MultiBind(New String() {"MotorState", "IsPreviewMode"}, New Object() {motor, Me}, FillProperty, _wagonModel, stateToBrush)

		Dim switchToBrush As New SwitchStateToBrushConverter
		Bind("Faults.FwdLimitSwitch", motor, FillProperty, _fwdLimitModel, switchToBrush)
		Bind("Faults.RevLimitSwitch", motor, FillProperty, _revLimitModel, switchToBrush)

		Dim selectedToBrush As New SelectedToBrushConverter
		' Data is passed as the converter parameter, so the converter can compare the selected
		' stagehand with this model's own motor.
		Bind("SelectedStagehand", Show.Instance, FillProperty, _selectionBounds, selectedToBrush, Data)
	End Sub
#End Region

#Region "Spikes"
	''' <summary>
	''' Calls the base first and then builds the spike's view. The cast below requires Data to
	''' already be a Motor.
	''' </summary>
	Protected Overrides Sub AddSpike(spike As Spike)
		MyBase.AddSpike(spike)

		' create view/model
		Dim mm As New SpikeModel

		' get motor
		Dim m As Motor = CType(Me.Data, Motor)

		mm.Data = spike ' should internally bind most values

		' bind additional values that we can't do from spike
		MultiBind(New String() {"Value", "Position.MinReverse", "Position.Units"}, New Object() {spike, m, m}, PositionOffsetProperty, mm, New MotorPositionToOffsetConverter)
		Bind("Scenery.WagonSizeY", m, SpikeModel.HeightProperty, mm)
		' Passing this group's Data, PreviewCue and IsPreviewMode to the spike lets it follow
		' later changes to them.
		Bind("Data", Me, SpikeModel.StagehandProperty, mm)
		Bind("PreviewCue", Me, SpikeModel.PreviewCueProperty, mm)
		Bind("IsPreviewMode", Me, IsPreviewModeProperty, mm)

		' add to list of models
		_spikes.Add(mm)

		' add to children
		_children.Add(mm)
		' The spike view follows the constructor's pattern: it is added to both _children and the
		' visual children.
		MyBase.AddVisual3DChild(mm)

		' Invalidate model if we are adding to a group
		InvalidateModel()
	End Sub
#End Region

End Class
