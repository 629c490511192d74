Namespace FxStates


''' <summary> The Soft Stopping state.
''' </summary>
Public Class SoftStopping
        Inherits FxState
        Public Sub New(fx As Fx)
        MyBase.New(fx)
    End Sub
    ''' <summary>
    ''' All four outputs are disabled, whatever the cue set or whichever outputs are active.
    ''' </summary>
    Public Overrides Sub SoftStop()
        'That's pretty brutal
        _fx.Connection.IssueRequestNow(FxOpcodes.DISABLE_OUTPUT & ",1") 'Feedback returns will pull us to the next state
        _fx.Connection.IssueRequestNow(FxOpcodes.DISABLE_OUTPUT & ",2")
        _fx.Connection.IssueRequestNow(FxOpcodes.DISABLE_OUTPUT & ",3")
        _fx.Connection.IssueRequestNow(FxOpcodes.DISABLE_OUTPUT & ",4")
    End Sub

    ''' <summary>
    ''' The first disable feedback returns to Idle. Feedback for the remaining outputs is then
    ''' handled by Idle.
    ''' </summary>
    Public Overrides Sub EndDisableOutput()
        _fx.FxState = _fx.states(FxState.FxStateEnum.Idle)
    End Sub

    Public Overrides ReadOnly Property StateName As String
        Get
            Return "SoftStopping"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return "Stopping"
    End Function
End Class

End Namespace
