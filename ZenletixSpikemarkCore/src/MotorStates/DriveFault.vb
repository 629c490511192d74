' Fault state for a drive fault. It stays put until the motor's drive-fault switch stops reading
' Activated, then passes itself to the shared fall-back logic of FaultedStateBase.
Imports Zenletix.SpikemarkCore.Stagehand

Namespace MotorStates
    Public Class DriveFault
        Inherits FaultedStateBase

        Public Sub New(motor As Motor)
            MyBase.New(motor)
        End Sub

        Public Overrides Sub DriveFaultChanged()
            ' Any switch value other than Activated counts as cleared; an Activated reading keeps
            ' the motor here.
            If Not Me._motor.Faults.DriveFault = SwitchState.Activated Then
                MyBase.FallBackToFaultedOrIdle(Me)
            End If
        End Sub

        Public Overrides ReadOnly Property StateName As String
            Get
                Return NameOf(DriveFault)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return "Drive fault abort"
        End Function
    End Class
End Namespace
