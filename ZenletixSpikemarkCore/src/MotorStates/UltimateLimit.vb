' Fault state for the ultimate limit switch. Auto mode sends the auto-mode request and kills the
' motor, and the state falls back only once the switch stops reading Activated.
Imports Zenletix.SpikemarkCore.Stagehand

Namespace MotorStates
    Public Class UltimateLimit
        Inherits FaultedStateBase

        Public Sub New(motor As Motor)
            MyBase.New(motor)
        End Sub

        Public Overrides Sub BeginAutoMode()
            Me._motor.Connection.IssueRequestNow(MotorOpcodes.AUTO_MODE + ",1")
            ' The request goes out before the kill, so the order of the two commands is fixed.
            MyBase.KillAndDisableMotor()
        End Sub

        Public Overrides Sub UltimateLimitSwitchChanged()
            ' Any switch value other than Activated counts as released.
            If Not Me._motor.Faults.UltimateLimitSwitch = SwitchState.Activated Then
                MyBase.FallBackToFaultedOrIdle(Me)
            End If
        End Sub

        Public Overrides ReadOnly Property StateName As String
            Get
                Return NameOf(UltimateLimit)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return "Ultimate limit abort"
        End Function
    End Class
End Namespace
