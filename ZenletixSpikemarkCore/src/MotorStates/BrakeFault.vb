' Fault state for a brake fault. It stays put until the motor's brake-fault switch stops reading
' Activated, then passes itself to the shared fall-back logic of FaultedStateBase.
Imports Zenletix.SpikemarkCore.Stagehand

Namespace MotorStates
    Public Class BrakeFault
        Inherits FaultedStateBase

        Public Sub New(motor As Motor)
            MyBase.New(motor)
        End Sub

        Public Overrides Sub BrakeFaultChanged()
            ' Any switch value other than Activated counts as cleared, and other events are left
            ' to the base state.
            If Not Me._motor.Faults.BrakeFault = SwitchState.Activated Then
                MyBase.FallBackToFaultedOrIdle(Me)
            End If
        End Sub

        Public Overrides ReadOnly Property StateName As String
            Get
                Return NameOf(BrakeFault)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return "Brake fault abort"
        End Function
    End Class
End Namespace
