' Shows the final state of a cue in a 3D viewport. For each motor or motor-group child in the
' cue's final movements it creates a StaticTargetSceneryController and a BoundTrackAxisController
' and adds both visuals to the viewport. Motor view models are found through FilterableStagehands,
' and motors without one are skipped. The controllers are kept in two lists so RebuildVisualizer
' can remove their visuals and generate them again.
Imports Ab3d.DirectX.Controls
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkWPF.Models
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports Zenletix.SpikemarkWPF.ViewModels.StageVisuals
Imports Zenletix.SpikemarkWPF.ViewModels.Visuals

Public Class GoableVisualizerVM

    Inherits VisualizerVM


  Private _backingCue As Cue
  ''' <summary>
  ''' Both lists grow in step, one entry each per motor shown; RebuildVisualizer uses them to find
  ''' the visuals to remove.
  ''' </summary>
  Private _sceneryControllers As List(Of StaticTargetSceneryController)
  Private _trackControllers As List(Of BoundTrackAxisController)

  Private _filterableStagehands As FilterableStagehands

  ''' <param name="filterableStagehands">This is needed by the reusable TrackAxisControllers</param>
  Public Sub New(goable As IGoable, viewport As DXViewportView, stageProvider As IStageProvider, filterableStagehands As FilterableStagehands)

    MyBase.New(viewport, stageProvider)

    _filterableStagehands = filterableStagehands

    _backingCue = TryCast(goable, Cue)
    If _backingCue Is Nothing Then
      Throw New ArgumentException("GoableVisualizerVM currently only supports Cues.")
    End If

    _sceneryControllers = New List(Of StaticTargetSceneryController)
    _trackControllers = New List(Of BoundTrackAxisController)

    ' Runs last because generation needs _filterableStagehands, _backingCue and both lists already
    ' set.
    GenerateSceneryFromGoable()

  End Sub

  ''' <summary>
  ''' Rebuilds the visualizer after global changes have been made.
  ''' </summary>
  Public Sub RebuildVisualizer()

    If _viewport IsNot Nothing AndAlso _viewport.Viewport3D IsNot Nothing Then

      For Each sceneryController In _sceneryControllers
        _viewport.Viewport3D.Children.Remove(sceneryController.Visual)
      Next
      For Each trackController In _trackControllers
        _viewport.Viewport3D.Children.Remove(trackController.Visual)
      Next
    End If

    ' Cleared even when no viewport was available, so regeneration never duplicates controllers.
    _sceneryControllers.Clear()
    _trackControllers.Clear()

    GenerateSceneryFromGoable()

  End Sub

  Protected Overrides Sub OnControlUnloaded()

  End Sub



  Private Sub GenerateSceneryFromGoable()

    ' Each pair maps a stagehand to its final movement in the cue.
    Dim movements = _backingCue.GetFinalMovements()

    For Each movepair In movements

      Dim stagehand = movepair.Key

      Dim movement = movepair.Value

      ' Stagehands that are not motors are skipped; groups are recognised inside the motor branch.
      If TypeOf stagehand Is Motor Then
        'handle MG/M differently
        If TypeOf stagehand Is MotorGroup Then
          Dim motorGroup = DirectCast(stagehand, MotorGroup)
          ' DirectCast throws if a group's movement is not a BaseGroupMovement, or a motor's is
          ' not a MotorMovement.
          Dim motorGroupMovement = DirectCast(movement, BaseGroupMovement)
          GenerateSceneryFromMotorGroup(motorGroup, motorGroupMovement)
        Else
          Dim motor = DirectCast(stagehand, Motor)
          
          GenerateSceneryFromMotor(motor, DirectCast(movement, MotorMovement))
        End If
      Else
        Continue For
      End If

    Next

  End Sub

  Private Sub GenerateSceneryFromMotorGroup(motorGroup As MotorGroup, movement As BaseGroupMovement)


    For Each child In motorGroup.Motors

      'check for movement/scenery
      Dim childVM = DirectCast(_filterableStagehands.GetStagehandVmFromStagehand(child), MotorVM)

      ' A child is skipped when the group has no movement or no MotorVM is found for it.
      If movement Is Nothing Or childVM Is Nothing Then
        Continue For
      End If

      Dim sceneryController As StaticTargetSceneryController

      ' A locked group gives every child the whole group movement; a plain group looks up each
      ' child's own move; any other type throws and stops generation for the remaining stagehands.
      If TypeOf movement Is LockedGroupMovement Then
        sceneryController = New StaticTargetSceneryController(movement, child)
      ElseIf TypeOf movement Is GroupMovement Then
        Dim childMove = DirectCast(movement, GroupMovement).FindChildMoveByMotor(child)
        sceneryController = New StaticTargetSceneryController(childMove, child)
      Else
        Throw New InvalidOperationException("Unsupported movement type.")
      End If

      ' One track per child, bound to its view model so the track follows later scenery edits.
      Dim trackController = New BoundTrackAxisController(childVM)

      _sceneryControllers.Add(sceneryController)
      _trackControllers.Add(trackController)


      ' The scenery visual is added before the track visual, matching the order used for single
      ' motors.
      _viewport.Viewport3D.Children.Add(sceneryController.Visual)
      _viewport.Viewport3D.Children.Add(trackController.Visual)

    Next

  End Sub

  Private Sub GenerateSceneryFromMotor(motor As Motor, movement As MotorMovement)

    ' The motor is skipped when no MotorVM is found, since BoundTrackAxisController
    ' throws ArgumentException on a null vm.
    Dim vm = CType(_filterableStagehands.GetStagehandVmFromStagehand(motor), MotorVM)
    If vm Is Nothing Then
      Return
    End If
    Dim sceneryController = New StaticTargetSceneryController(movement, motor)
    Dim trackController = New BoundTrackAxisController(vm)

    _sceneryControllers.Add(sceneryController)
    _trackControllers.Add(trackController)

    _viewport.Viewport3D.Children.Add(sceneryController.Visual)
    _viewport.Viewport3D.Children.Add(trackController.Visual)

  End Sub

End Class
