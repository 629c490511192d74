Namespace MotorStates
    ''' <summary>
    ''' E-stop fault. It is left only when the stop is released, also across a closed and restored
    ''' link.
    ''' </summary>
    Public Class EStop
        Inherits FaultedStateBase

        Public Sub New(motor As Motor)
            MyBase.New(motor)
        End Sub

        Public Overrides Sub NetworkClosed()
        End Sub

        Public Overrides Sub EStopChanged(stopped As Boolean)
            ' The flag is recorded for both values. Only a release calls LeavingEStop and falls
            ' back.
            Me._motor.Faults.EStop = stopped
            If Not stopped Then
                Me._motor.Drive.LeavingEStop()
                MyBase.FallBackToFaultedOrIdle(Me)
            End If
        End Sub

        Public Overrides ReadOnly Property StateName As String
            Get
                Return NameOf(EStop)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return "E-Stop"
        End Function
    End Class
End Namespace
