' Fx state for a lost link: only a connection event leaves it, going to Idle, while the inherited
' emergency stop still applies.
Imports Zenletix.SpikemarkCore.Movements

Namespace FxStates
Public Class Disconnected
  Inherits FxState

  Public Sub New(ByVal fx As Fx)
    MyBase.New(fx)
  End Sub

  Public Overrides Sub NetworkConnected()
    _fx.FxState = _fx.states(FxState.FxStateEnum.Idle)
 End Sub

  Public Overrides ReadOnly Property StateName As String
    Get
      Return "Disconnected"
    End Get
  End Property

  Public Overrides Function ToString() As String
    Return "Disconnected"
  End Function
End Class
End Namespace
