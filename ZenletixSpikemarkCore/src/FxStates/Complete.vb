' Fx state reached after a cue finishes. Loading a movement or changing an output first drops to
' Idle and then repeats the call on Idle, so Idle's handling applies.
Imports Zenletix.SpikemarkCore.Movements

Namespace FxStates
Public Class Complete
  Inherits FxState

  Public Sub New(ByVal fx As Fx)
    MyBase.New(fx)
  End Sub

  Public Overrides Sub LoadMovement(ByVal move As Movement)
    _fx.FxState = _fx.states(FxState.FxStateEnum.Idle)
    _fx.FxState.LoadMovement(move)
  End Sub

  Public Overrides Sub BeginDisableOutput(ByVal outputNumber As Integer)
    _fx.FxState = _fx.states(FxState.FxStateEnum.Idle)
    _fx.FxState.BeginDisableOutput(outputNumber)
  End Sub

  Public Overrides Sub BeginEnableOutput(ByVal outputNumber As Integer)
    _fx.FxState = _fx.states(FxState.FxStateEnum.Idle)
    _fx.FxState.BeginEnableOutput(outputNumber)
  End Sub

  Public Overrides Sub SoftStop()
    ' Soft stop switches to SoftStopping and repeats the call there, so that state, not Complete,
    ' carries out the stop.
    _fx.FxState = _fx.states(FxState.FxStateEnum.SoftStopping)
    _fx.FxState.SoftStop()
  End Sub

  Public Overrides ReadOnly Property StateName As String
    Get
      Return "Complete"
    End Get
  End Property

  Public Overrides Function ToString() As String
    Return "Complete cue"
  End Function
End Class
End Namespace
