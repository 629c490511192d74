' Faulted motor state held while the stagehand busy fault is activated. When that input changes to
' anything other than Activated, it lets the base class choose the state to fall back to.
Namespace MotorStates
Public Class StagehandBusyFault
    Inherits FaultedStateBase

    Public Sub New(motor As Motor)

        MyBase.New(motor)

    End Sub


    Public Overrides Sub StagehandBusyFaultChanged()
        If _motor.Faults.StagehandBusyFault <> Stagehand.SwitchState.Activated Then
            FallBackToFaultedOrIdle(Me)
        End If
    End Sub

    Public Overrides ReadOnly Property StateName As String
        Get
            Return "StagehandBusyFault"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return "Stagehand busy fault"
    End Function


End Class
End Namespace
