Namespace FxStates
''' <summary>
''' A repeated stop signal is ignored here, and so is a closed or restored link: the unit stays
''' stopped until the stop is released.
''' </summary>
Public Class EStopped
  Inherits FxState

  Public Sub New(ByVal fx As Fx)
    MyBase.New(fx)
  End Sub

  Public Overrides Sub NetworkClosed()
  End Sub

  Public Overrides Sub EStopChanged(ByVal stopped As Boolean)
    ' On release, the unit returns to Idle if the connection is up, and to Disconnected otherwise.
    If Not stopped Then
      If _fx.Connection.Status = ConnectionState.Connected Then
        _fx.FxState = _fx.states(FxState.FxStateEnum.Idle)
      Else
        _fx.FxState = _fx.states(FxState.FxStateEnum.Disconnected)
      End If
    End If
  End Sub

  Public Overrides ReadOnly Property StateName As String
    Get
      Return "EStopped"
    End Get
  End Property

  Public Overrides Function ToString() As String
    Return "E-Stop"
  End Function
End Class
End Namespace
