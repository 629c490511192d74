' Fx state with no movement and no manual output. It can load a movement, which moves to
' MovementLoaded, or drive outputs by hand.
Imports Zenletix.SpikemarkCore.Movements
Imports ZENLETIX.Logging

Namespace FxStates
Public Class Idle
  Inherits FxState

  Public Sub New(ByVal fx As Fx)
    MyBase.New(fx)
  End Sub

  Public Overrides Sub BeginEnableOutput(ByVal outputNumber As Integer)
    ActivityLog.LogInfo(Me, $"Manually active output {outputNumber}")
    ' Only sends the request; the state stays Idle until EndEnableOutput reports completion and
    ' moves to ManualOutput.
    _fx.Connection.IssueRequestNow(FxOpcodes.ENABLE_OUTPUT & "," & outputNumber.ToString)
  End Sub

  Public Overrides Sub EndEnableOutput()
    _fx.FxState = _fx.states(FxState.FxStateEnum.ManualOutput)
  End Sub

  Public Overrides Sub BeginDisableOutput(ByVal outputNumber As Integer)
    ' There is no EndDisableOutput override, so a disable from Idle sends the request and leaves
    ' the state unchanged.
    _fx.Connection.IssueRequestNow(FxOpcodes.DISABLE_OUTPUT & "," & outputNumber.ToString)
  End Sub

  Public Overrides Sub LoadMovement(ByVal move As Movement)
    _fx.CurrentMovement = move
    _fx.FxState = _fx.states(FxState.FxStateEnum.MovementLoaded)
  End Sub

  Public Overrides Sub SoftStop()
    _fx.FxState = _fx.states(FxState.FxStateEnum.SoftStopping)
    _fx.FxState.SoftStop()
  End Sub

  Public Overrides ReadOnly Property StateName As String
    Get
      Return "Idle"
    End Get
  End Property

  Public Overrides Function ToString() As String
    Return "Idle"
  End Function
End Class
End Namespace
