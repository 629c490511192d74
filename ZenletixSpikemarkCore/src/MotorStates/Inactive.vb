' Faulted state for a motor taken out of service. While inactive, fault-switch, load-cell and
' EStop events only add or remove the matching state objects in the shared set without changing
' the motor's state, and interlock and busy events are ignored. SetActive uses the collected set
' to choose the next state: the last recorded fault, otherwise Idle or Disconnected depending on
' the connection. Group and velocity jog requests, group motion changes and group faults are
' ignored, though a soft stop still reaches the platform. SLZMismatch and SlzAbortChanged are not
' overridden, so the switching versions in FaultedStateBase still apply to them.
Imports System.Collections.Generic
Imports ZENLETIX.Logging

Namespace MotorStates

    ''' <summary>
    ''' Possible error from a Motor.
    ''' </summary>
    ''' <remarks>
    ''' Inacive works a little different from other faulted states
    ''' Start inactive and we want to add one to the stack
    ''' </remarks>
    Public Class Inactive : Inherits FaultedStateBase

        ''' <summary>
        ''' Standard constructor.
        ''' </summary>
        ''' <param name="myMotor">The motor to which this state applies.</param>
        Public Sub New(myMotor As Motor)
            MyBase.New(myMotor)
        End Sub

#Region "Incoming State Transitions"

#Region "Instructions from Above"

        Public Overrides ReadOnly Property IsInactive() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Nothing is passed because this class's FallBackToFaultedOrIdle removes nothing; the set
        ''' already holds exactly the faults recorded so far. For example, a motor made inactive
        ''' from DriveFault starts with the DriveFault state in its set. If the drive fault clears
        ''' meanwhile, the set is empty and SetActive leads to Idle when connected.
        ''' </summary>
        Public Overrides Sub SetActive()
            FallBackToFaultedOrIdle(Nothing)
        End Sub

        ''' <summary>
        ''' The motor is already inactive, so a repeated call does nothing and the set is not
        ''' extended.
        ''' </summary>
        Public Overrides Sub SetInactive()
        End Sub

#End Region

#Region "Low level controller changes"

        ''' <summary>
        ''' This overrides the base clear, so faults recorded before or during inactivity survive a
        ''' network close.
        ''' </summary>
        Public Overrides Sub NetworkClosed()
        End Sub

        ''' <summary>
        ''' Each handler below stores the fault's own object from _motor.States, not this state, so
        ''' that SetActive can restore that fault later.
        ''' </summary>
        Public Overrides Sub UltimateLimitSwitchChanged()
            If _motor.Faults.UltimateLimitSwitch = Stagehand.SwitchState.Activated Then
                _faults.Add(_motor.States(MotorState.MotorStateEnum.UltimateLimit))
            Else
                _faults.Remove(_motor.States(MotorState.MotorStateEnum.UltimateLimit))
            End If
        End Sub

        Public Overrides Sub XGrooveSwitchChanged()
            If _motor.Faults.XGrooveSwitch = Stagehand.SwitchState.Activated Then
                _faults.Add(_motor.States(MotorState.MotorStateEnum.XGroove))
            Else
                _faults.Remove(_motor.States(MotorState.MotorStateEnum.XGroove))
            End If
        End Sub

        Public Overrides Sub DriveFaultChanged()

            If _motor.Faults.DriveFault = Stagehand.SwitchState.Activated Then
                _faults.Add(_motor.States(MotorState.MotorStateEnum.DriveFault))
            Else
                _faults.Remove(_motor.States(MotorState.MotorStateEnum.DriveFault))
            End If

        End Sub

        Public Overrides Sub BrakeFaultChanged()

            If _motor.Faults.BrakeFault = Stagehand.SwitchState.Activated Then
                _faults.Add(_motor.States(MotorState.MotorStateEnum.BrakeFault))
            Else
                _faults.Remove(_motor.States(MotorState.MotorStateEnum.BrakeFault))
            End If

        End Sub

        Public Overrides Sub ExternalFaultChanged()

            If _motor.Faults.ExternalFault = Stagehand.SwitchState.Activated Then
                _faults.Add(_motor.States(MotorState.MotorStateEnum.ExternalFault))
            Else
                _faults.Remove(_motor.States(MotorState.MotorStateEnum.ExternalFault))
            End If

        End Sub

        ''' <summary>
        ''' Overweight and underweight are tracked separately, so both can be in the set at once.
        ''' </summary>
        Public Overrides Sub LoadCellStateChanged()

            If _motor.LoadCell.MotorIsOverweight Then
                _faults.Add(_motor.States(MotorState.MotorStateEnum.Overweight))
            Else
                _faults.Remove(_motor.States(MotorState.MotorStateEnum.Overweight))
            End If

            If _motor.LoadCell.MotorIsUnderweight Then
                _faults.Add(_motor.States(MotorState.MotorStateEnum.Underweight))
            Else
                _faults.Remove(_motor.States(MotorState.MotorStateEnum.Underweight))
            End If

        End Sub

        Public Overrides Sub LoadCellMismatch()
            If _motor.LoadCell.LoadCellIsMismatched Then
                _faults.Add(_motor.States(MotorState.MotorStateEnum.LoadCellMismatch))
            Else
                _faults.Remove(_motor.States(MotorState.MotorStateEnum.LoadCellMismatch))
            End If
        End Sub

        ''' <summary>
        ''' Interlock and busy changes are not recorded while inactive.
        ''' </summary>
        Public Overrides Sub FwdInterlockChanged()
        End Sub

        Public Overrides Sub RevInterlockChanged()
        End Sub

        Public Overrides Sub StagehandBusyFaultChanged()
        End Sub

        Public Overrides Sub AllStopInterlockChanged()

            If _motor.Faults.AllStopInterlock = Stagehand.SwitchState.Activated Then
                _faults.Add(_motor.States(MotorState.MotorStateEnum.AllStopInterlock))
            Else
                _faults.Remove(_motor.States(MotorState.MotorStateEnum.AllStopInterlock))
            End If

        End Sub

        Public Overrides Sub EStopChanged(stopped As Boolean)

            ' If it's stopped then this fault is added and the state is switched not matter what.
            ' (Note that the state might already be stopped.)
            If stopped Then
                ' Only the set changes here; the motor remains Inactive until SetActive.
                _faults.Add(_motor.States(MotorState.MotorStateEnum.EStop))
            Else
                _faults.Remove(_motor.States(MotorState.MotorStateEnum.EStop))
            End If

        End Sub

#End Region

#Region "Infrastructure"

        Public Overrides Sub AbortGroupJog()
        End Sub

        Public Overrides Sub BeginGroupJog(direction As Integer, accel As Double)
        End Sub

        Public Overrides Sub BeginChangeGroupJogSpeed(direction As Integer, velocity As Double)
        End Sub

        Public Overrides Sub BeginVelocityJog(direction As Integer, accel As Double)
        End Sub

        Public Overrides Sub EnableGroupMotion()
        End Sub

        Public Overrides Sub DisableGroupMotion()
        End Sub

        Public Overrides Sub BeginGroupFault()
        End Sub

        ''' <summary>
        ''' Soft stop is the only request in this region that is still passed to the hardware.
        ''' </summary>
        Public Overrides Sub BeginSoftStop()
            Me._motor.HardwareInfo.PlatformMotionTrait.SoftStop()
        End Sub

#End Region

#End Region

#Region "UI"

        Public Overrides ReadOnly Property StateName() As String
            Get
                Return "Inactive"
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return "Inactive"
        End Function

#End Region

#Region "Internal State Changes"

        ''' <summary>
        ''' Unlike the base version, nothing is removed, and the chosen fault state is given this
        ''' set before it becomes current, so it keeps tracking the faults still outstanding.
        ''' </summary>
        Protected Overrides Sub FallBackToFaultedOrIdle(clearedState As FaultedStateBase)
            If _faults.Count > 0 Then
                _faults.Last().Faults = Faults
                _motor.State = _faults.Last()
            ElseIf _motor.Connection.Status = ConnectionState.Connected Then
                SetMotorState(MotorState.MotorStateEnum.Idle)
                If _motor.HardwareInfo.FirmwareVersion = -1 Then
                    _motor.RequestHardwareVersion()
                End If
            Else
                SetMotorState(MotorState.MotorStateEnum.Disconnected)
            End If
        End Sub

#End Region

    End Class
End Namespace
