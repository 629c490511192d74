' Motor state while the network link is down. A connection event moves the motor to Idle and asks
' for its hardware version, while a soft stop is still sent to the motion platform.
Imports Zenletix.SpikemarkCore.Movements

Namespace MotorStates
    Public Class Disconnected
        Inherits MotorState

        Public Sub New(motor As Motor)
            MyBase.New(motor)
        End Sub

        Public Overrides Sub NetworkConnected()
            ' The state changes before the version request, so anything that follows runs with
            ' Idle as the current state.
            SetMotorState(MotorState.MotorStateEnum.Idle)
            Me._motor.RequestHardwareVersion()
        End Sub

        Public Overrides Sub BeginSoftStop()
            Me._motor.HardwareInfo.PlatformMotionTrait.SoftStop()
        End Sub

        Public Overrides ReadOnly Property StateName As String
            Get
                Return NameOf(Disconnected)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return "Disconnected"
        End Function
    End Class
End Namespace
