Namespace FxStates
Public Class Inactive
  Inherits FxState

  Public Sub New(ByVal myFx As Fx)
    MyBase.New(myFx)
  End Sub

  ''' <summary>
  ''' Returns to Idle if the connection is up, and to Disconnected otherwise.
  ''' </summary>
  Public Overrides Sub SetActive()
    If _fx.Connection.Status = ConnectionState.Connected Then
      SetFxState(FxState.FxStateEnum.Idle)
    Else
      SetFxState(FxState.FxStateEnum.Disconnected)
    End If
  End Sub

  ''' <summary>
  ''' Empty so that a closed link does not pull an inactive unit into Disconnected, from where a
  ''' reconnect would make it active again.
  ''' </summary>
  Public Overrides Sub NetworkClosed()
  End Sub

  ''' <summary>
  ''' Empty so that an e-stop does not pull an inactive unit into EStop.
  ''' </summary>
  Public Overrides Sub EStopChanged(ByVal stopped As Boolean)
  End Sub

  Public Overrides ReadOnly Property StateName As String
    Get
      Return "Inactive"
    End Get
  End Property

  Public Overrides Function ToString() As String
    Return "Inactive"
  End Function
End Class
End Namespace
