Imports Zenletix.SpikemarkCore.Stagehand
Namespace MotorStates
''' <summary>
''' Motor state while a soft stop decelerates. It refuses new motion requests until the stop time
''' expires, then picks the next state from the fault switches.
''' </summary>
Public Class SoftStopping
    Inherits MotorState

    Public Sub New(motor As Motor)
        MyBase.New(motor)
    End Sub

    ''' <summary>
    ''' Motion is aborted first, then only the first active condition in this fixed order decides
    ''' the state. For example, with the reverse limit and a drive fault both active, the result is
    ''' ReverseLimit. E-stop, encoder and speed-limited-zone conditions are not checked here.
    ''' </summary>
    Public Overrides Sub MovementTimeExpired()
        KillAndDisableMotor()

        If _motor.Faults.FwdLimitSwitch = SwitchState.Activated Then
            SetMotorState(MotorStateEnum.ForwardLimit)
        ElseIf _motor.Faults.RevLimitSwitch = SwitchState.Activated Then
            SetMotorState(MotorStateEnum.ReverseLimit)
        ElseIf _motor.Faults.FwdInterlock = SwitchState.Activated Then
            SetMotorState(MotorStateEnum.FwdInterlock)
        ElseIf _motor.Faults.RevInterlock = SwitchState.Activated Then
            SetMotorState(MotorStateEnum.RevInterlock)
        ElseIf _motor.Faults.UltimateLimitSwitch = SwitchState.Activated Then
            SetMotorState(MotorStateEnum.UltimateLimit)
        ElseIf _motor.Faults.BrakeFault = SwitchState.Activated Then
            SetMotorState(MotorStateEnum.BrakeFault)
        ElseIf _motor.Faults.DriveFault = SwitchState.Activated Then
            SetMotorState(MotorStateEnum.DriveFault)
        ElseIf _motor.Faults.ExternalFault = SwitchState.Activated Then
            SetMotorState(MotorStateEnum.ExternalFault)
        ElseIf _motor.Faults.AllStopInterlock = SwitchState.Activated Then
            SetMotorState(MotorStateEnum.AllStopInterlock)
        ElseIf _motor.Faults.XGrooveSwitch = SwitchState.Activated Then
            SetMotorState(MotorStateEnum.XGroove)
        ElseIf _motor.LoadCell.MotorIsOverweight.GetValueOrDefault Then
            SetMotorState(MotorStateEnum.Overweight)
        ElseIf _motor.LoadCell.MotorIsUnderweight.GetValueOrDefault Then
            SetMotorState(MotorStateEnum.Underweight)
        Else
            SetMotorState(MotorStateEnum.Idle)
        End If
    End Sub

    Public Overrides ReadOnly Property IsIdle As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property IsLoaded As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property IsRunning As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property IsComplete As Boolean
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' The stop counts as faulted while in progress; the idle, loaded, running and complete flags
    ''' are all False.
    ''' </summary>
    Public Overrides ReadOnly Property IsFaulted As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' These empty overrides ignore load, manual, jog and move requests while stopping.
    ''' </summary>
    Public Overrides Sub BeginLoadMovement(move As Movements.Movement)
    End Sub
    Public Overrides Sub BeginManualMode()
    End Sub
    Public Overrides Sub BeginVelocityJog(direction As Integer, accel As Double)
    End Sub
    Public Overrides Sub BeginGroupJog(direction As Integer, accel As Double)
    End Sub
    Public Overrides Sub BeginMoveToPosition(position As Double, Optional needsToSendAccel As Boolean = False)
    End Sub
    ''' <summary>
    ''' A repeated soft stop request is ignored. This also absorbs the CAT1 fallback to
    ''' BeginSoftStop on hardware without CAT1 support.
    ''' </summary>
    Public Overrides Sub BeginSoftStop()
    End Sub
    Public Overrides ReadOnly Property StateName As String
        Get
            Return "SoftStopping"
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return "Stopping"
    End Function
End Class
End Namespace
