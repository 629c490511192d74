' Soft-stopped state of an Fx, which gives way to Idle on loading a movement or on a request to
' enable or disable an output. It sets _fx.FxState to the Idle object held in _fx.states, then
' repeats the same call on it, so Idle handles the request.
Option Explicit On
Option Strict On
Option Infer Off
Imports Zenletix.SpikemarkCore.Movements
Namespace FxStates
Public Class SoftStopped
    Inherits FxState

#Region "Constructor"
    Public Sub New(fx As Fx)
        MyBase.New(fx)
    End Sub
#End Region

#Region ""
    Public Overrides Sub LoadMovement(movement As Movement)
        ' The switch must come first: the next line calls through _fx.FxState, so it reaches Idle
        ' rather than coming back into this state.
        _fx.FxState = _fx.states(FxStateEnum.Idle)
        _fx.FxState.LoadMovement(movement)
    End Sub

    Public Overrides Sub BeginDisableOutput(outputNumber As Integer)
        _fx.FxState = _fx.states(FxStateEnum.Idle)
        _fx.FxState.BeginDisableOutput(outputNumber)
    End Sub

    Public Overrides Sub BeginEnableOutput(outputNumber As Integer)
        _fx.FxState = _fx.states(FxStateEnum.Idle)
        _fx.FxState.BeginEnableOutput(outputNumber)
    End Sub

    Public Overrides ReadOnly Property StateName As String
        Get
            Return "SoftStopped"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return "Soft stopped"
    End Function
#End Region

End Class
End Namespace
