' Fx state while an output was switched on by hand. Outputs can be disabled or a movement loaded,
' while BeginEnableOutput keeps the empty default.
Imports Zenletix.SpikemarkCore.Movements

Namespace FxStates
Public Class ManualOutput
  Inherits FxState

  Public Sub New(ByVal fx As Fx)
    MyBase.New(fx)
  End Sub

  Public Overrides Sub LoadMovement(ByVal move As Movement)
    _fx.CurrentMovement = move
    _fx.FxState = _fx.states(FxState.FxStateEnum.MovementLoaded)
  End Sub

  Public Overrides Sub BeginDisableOutput(ByVal outputNumber As Integer)
    _fx.Connection.IssueRequestNow(FxOpcodes.DISABLE_OUTPUT & "," & outputNumber.ToString)
  End Sub

  ''' <summary>
  ''' Completing any disable returns to Idle, whichever output it was.
  ''' </summary>
  Public Overrides Sub EndDisableOutput()
    _fx.FxState = _fx.states(FxState.FxStateEnum.Idle)
  End Sub

  Public Overrides ReadOnly Property StateName As String
    Get
      Return "ManualOutput"
    End Get
  End Property

  Public Overrides Function ToString() As String
    Return "Manual Output"
  End Function
End Class
End Namespace
