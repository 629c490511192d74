' Faulted motor state held while the all-stop interlock is activated. It reacts only when that
' input changes, and once the switch reads anything other than Activated it lets the base class
' pick the next state.
Namespace MotorStates
Public Class AllStopInterlock
    Inherits FaultedStateBase

    Public Sub New(motor As Motor)

        MyBase.New(motor)

    End Sub

    Public Overrides Sub AllStopInterlockChanged()
        If _motor.Faults.AllStopInterlock <> Stagehand.SwitchState.Activated Then
            FallBackToFaultedOrIdle(Me)
        End If
    End Sub

    Public Overrides ReadOnly Property StateName As String
        Get
            Return "AllStopInterlock"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return "All stop interlock fault abort"
    End Function


End Class
End Namespace
