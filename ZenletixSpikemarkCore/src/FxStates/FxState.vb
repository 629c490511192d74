' Base of the Fx states. Each handler acts for the Fx and may swap _fx.FxState for another shared
' instance from _fx.states, keyed by FxStateEnum. Most handlers do nothing here, so a state reacts
' only to what it overrides, apart from the link-closed and emergency-stop defaults.
Imports Zenletix.SpikemarkCore.Movements

Namespace FxStates
Public MustInherit Class FxState
  Protected _fx As Fx
  Public MustOverride ReadOnly Property StateName As String
  Public Enum FxStateEnum
    Disconnected
    Idle
    Running
    Complete
    ManualOutput
    MovementLoaded
    Fault
    SoftStopping
    EStop
    Inactive
  End Enum
  Public Sub New(ByVal fx As Fx)
    _fx = fx
  End Sub

  Public Overridable Sub NetworkClosed()
    _fx.FxState = _fx.states(FxState.FxStateEnum.Disconnected)
  End Sub

  Public Overridable Sub NetworkConnected()
  End Sub

  Public Overridable Sub BeginEnableOutput(ByVal outputNumber As Integer)
  End Sub

  Public Overridable Sub EndEnableOutput()
  End Sub
  Public Overridable Sub BeginDisableOutput(ByVal outputNumber As Integer)
  End Sub

  Public Overridable Sub EndDisableOutput()
  End Sub

  Public Overridable Sub EStopChanged(ByVal stopped As Boolean)
    ' Only a stop going on is handled here; releasing it is left to the EStop state. The state
    ' changes first, then the head of any current movement is told of the stop.
    If stopped Then
      _fx.FxState = _fx.states(FxState.FxStateEnum.EStop)
      If _fx.CurrentMovement IsNot Nothing Then
        _fx.CurrentMovement.GetHead.EStopHappened()
      End If
    End If
  End Sub

  Public Overridable Sub LoadMovement(ByVal move As Movement)
  End Sub

  Public Overridable Sub UnLoadMovement(ByVal move As Movement)
  End Sub

  Public Overridable Sub RunMovement()
  End Sub

  Public Overridable Sub SoftStop()
  End Sub

  Public Overridable Sub OutputsChanged()
  End Sub

  ''' <summary>
  ''' Any state that keeps this handler goes to Inactive.
  ''' </summary>
  Public Overridable Sub SetInactive()
    SetFxState(FxState.FxStateEnum.Inactive)
  End Sub

  Public Overridable Sub SetActive()
  End Sub
  Public Overrides Function ToString() As String
    Return "Base State"
  End Function

  ''' <summary>
  ''' A convenience method to set the Fx state.
  ''' </summary>
  Protected Sub SetFxState(ByVal newState As FxState.FxStateEnum)
    _fx.FxState = _fx.states(newState)
  End Sub
End Class
End Namespace
