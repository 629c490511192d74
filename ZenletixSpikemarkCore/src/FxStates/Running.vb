Namespace FxStates


''' <summary> The Running state.
''' We are waiting for feedback as the cue runs and then we should relax to the Complete state.
''' </summary>
    Public Class Running
    Inherits FxState
        Public Sub New(fx As Fx)
            MyBase.New(fx)
        End Sub
        ''' <summary>
        ''' Any output feedback completes the cue. Which output changed is not checked.
        ''' </summary>
        Public Overrides Sub OutputsChanged()
            _fx.FxState = _fx.states(FxState.FxStateEnum.Complete)
        End Sub

        Public Overrides Sub SoftStop()
            ' The state is set before forwarding, so the call reaches SoftStopping and not this
            ' override again.
            _fx.FxState = _fx.states(FxState.FxStateEnum.SoftStopping)
            _fx.FxState.SoftStop() 'Continue this process with the soft stopping state
        End Sub

        Public Overrides ReadOnly Property StateName As String
            Get
                Return "Running"
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return "Running Cue"
        End Function
    End Class

End Namespace
