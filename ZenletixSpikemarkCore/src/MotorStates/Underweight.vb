' Fault state for an underweight load cell. While active it also tracks an overweight reading by
' adding or removing the Overweight state in its fault list, and it falls back once the
' underweight reading clears.
Imports Zenletix.SpikemarkCore.Stagehand

Namespace MotorStates
    Public Class Underweight
        Inherits FaultedStateBase

        Public Sub New(motor As Motor)
            MyBase.New(motor)
        End Sub

        Public Overrides Sub BeginAutoMode()
            ' The auto-mode request is sent before the motor is killed and disabled.
            Me._motor.Connection.IssueRequestNow(MotorOpcodes.AUTO_MODE + ",1")
            MyBase.KillAndDisableMotor()
        End Sub

        Public Overrides Sub LoadCellStateChanged()
            If Me._motor.LoadCell.MotorIsOverweight = True Then
                ' The Overweight state joins this fault list and is given this state's Faults, so
                ' either state can later fall back knowing the other fault.
                MyBase._faults.Add(Me._motor.States(MotorState.MotorStateEnum.Overweight))
                CType(Me._motor.States(MotorState.MotorStateEnum.Overweight), FaultedStateBase).Faults = Me.Faults
            Else
                Me.Faults.Remove(Me._motor.States(MotorState.MotorStateEnum.Overweight))
            End If
            ' The list is updated before this check, so the fall-back sees whether Overweight is
            ' still pending.
            If (Me._motor.LoadCell.MotorIsUnderweight = False) Then
                'should work to prevent flicker?  maybe not since underweight delay is going to be so low?
                MyBase.FallBackToFaultedOrIdle(Me)
            End If
        End Sub

        Public Overrides ReadOnly Property StateName As String
            Get
                Return NameOf(Underweight)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return "Underweight abort"
        End Function
    End Class
End Namespace
