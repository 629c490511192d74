' Shared behaviour for motor states that report a fault: every status flag except IsFaulted reads
' False, and a set of earlier fault states is carried from one fault state to the next. When a new
' fault is raised, the current state adds itself to the set, switches the motor to the matching
' fault state through SetMotorState, and then assigns the same set object to that new state. All
' fault states in a chain therefore read and change one collection. When a fault clears, the
' handlers only remove its state object from the set and leave the shown state as it is, and
' FallBackToFaultedOrIdle later picks the next state from whatever the set still holds.
Imports System.Collections.Generic
Imports ZENLETIX.Logging

Namespace MotorStates

    ''' <summary>
    ''' Possible error from a Motor.
    ''' </summary>
    Public MustInherit Class FaultedStateBase : Inherits MotorState

        ''' <summary>
        ''' Earlier fault states that are still active beneath this one. The set is shared by
        ''' reference, because each handler assigns it to the next state, so a change made by any
        ''' state in the chain is seen by all of them. Adding a state that is already present leaves
        ''' the set unchanged.
        ''' </summary>
        Protected _faults As New HashSet(Of FaultedStateBase)

        ''' <summary>
        ''' Standard constructor.
        ''' </summary>
        ''' <param name="motor">The motor to which this state applies.</param>
        Public Sub New(motor As Motor)
            MyBase.New(motor)
        End Sub

        'Defining what each what type of state it is
        Public Overrides ReadOnly Property IsIdle() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property IsLoaded() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property IsRunning() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property IsComplete() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property IsFaulted() As Boolean
            Get
                Return True
            End Get
        End Property

#Region "Outgoing State Transitions"

#Region "Operator Button Presses"

        ''' <summary>
        ''' Clearing the set on network close drops every recorded fault, so a later fall-back finds
        ''' it empty and chooses between Idle and Disconnected.
        ''' </summary>
        Public Overrides Sub NetworkClosed()
            MyBase.NetworkClosed()
            Faults.Clear()
        End Sub

        ''' <summary>
        ''' The base call runs first. This state is then pushed into the set, and the set is handed
        ''' to whatever _motor.State now holds. That state must derive from FaultedStateBase, or the
        ''' DirectCast throws InvalidCastException.
        ''' </summary>
        Public Overrides Sub SetInactive()
            MyBase.SetInactive()
            Faults.Add(Me)
            DirectCast(_motor.State, FaultedStateBase).Faults = Faults
        End Sub

        ''' <summary>
        ''' Reset is requested with the motor's own ResetMethod, and no state change happens here.
        ''' </summary>
        Public Overrides Sub BeginReset()
            _motor.Reset(_motor.ResetMethod)
        End Sub

#End Region


#Region "Motor status changes"

        Public Overrides Sub EStopChanged(stopped As Boolean)
            ' If it's upstopped then this fault is added and the state is switched not matter what.
            ' (Note that the state might already be upstopped.)

            If stopped Then
                _faults.Add(Me)
                SetMotorState(MotorState.MotorStateEnum.EStop)
                ' The EStop state receives this set, which now includes this state, so the fault
                ' shown before the stop can be restored later.
                DirectCast(_motor.State, FaultedStateBase).Faults = Faults
                ' evaluate a possible non-esig call on estop happening.
                If _motor.CurrentMovement IsNot Nothing Then
                    _motor.CurrentMovement.GetHead.EStopHappened()
                End If
            Else
                ' Released while another fault is shown: the flag is recorded and the drive told,
                ' as the EStop state does, so a later press is heard again.
                _motor.Faults.EStop = stopped
                _motor.Drive.LeavingEStop()
                ' Only the EStop entry leaves the set, and the fault currently shown stays in
                ' place.
                Me.Faults.Remove(_motor.States(MotorState.MotorStateEnum.EStop))
            End If
        End Sub

        ''' <summary>
        ''' On activation this state joins the set, SetMotorState moves the motor to the fault's own
        ''' state, and that state is given the same set. On release, the fault's entry from
        ''' _motor.States is removed from the set, and the shown state stays. The other handlers in
        ''' this region follow the same pattern. For example, from DriveFault a brake fault leads to
        ''' BrakeFault holding the DriveFault state; when the drive fault later clears,
        ''' _motor.States(DriveFault) is removed from that set while BrakeFault remains shown.
        ''' </summary>
        Public Overrides Sub BrakeFaultChanged()
            If _motor.Faults.BrakeFault = Stagehand.SwitchState.Activated Then
                _faults.Add(Me)
                SetMotorState(MotorState.MotorStateEnum.BrakeFault)
                DirectCast(_motor.State, FaultedStateBase).Faults = Me.Faults
            Else
                Me.Faults.Remove(_motor.States(MotorState.MotorStateEnum.BrakeFault))
            End If
        End Sub

        Public Overrides Sub StagehandBusyFaultChanged()
            If _motor.Faults.StagehandBusyFault = Stagehand.SwitchState.Activated Then
                _faults.Add(Me)
                SetMotorState(MotorState.MotorStateEnum.StagehandBusyFault)
                DirectCast(_motor.State, FaultedStateBase).Faults = Faults
            Else
                Me.Faults.Remove(_motor.States(MotorState.MotorStateEnum.StagehandBusyFault))
            End If

        End Sub

        Public Overrides Sub ExternalFaultChanged()
            If _motor.Faults.ExternalFault = Stagehand.SwitchState.Activated Then
                _faults.Add(Me)
                SetMotorState(MotorState.MotorStateEnum.ExternalFault)
                DirectCast(_motor.State, FaultedStateBase).Faults = Faults
            Else
                Me.Faults.Remove(_motor.States(MotorState.MotorStateEnum.ExternalFault))
            End If
        End Sub

        Public Overrides Sub DriveFaultChanged()
            If _motor.Faults.DriveFault = Stagehand.SwitchState.Activated Then
                _faults.Add(Me)
                SetMotorState(MotorState.MotorStateEnum.DriveFault)
                DirectCast(_motor.State, FaultedStateBase).Faults = Faults
                ' Runs on this object after the motor has already been moved to DriveFault.
                HandleDriveError(True)
            Else
                Me.Faults.Remove(_motor.States(MotorState.MotorStateEnum.DriveFault))
            End If

        End Sub

        Public Overrides Sub UltimateLimitSwitchChanged()
            If _motor.Faults.UltimateLimitSwitch = Stagehand.SwitchState.Activated Then
                _faults.Add(Me)
                SetMotorState(MotorState.MotorStateEnum.UltimateLimit)
                DirectCast(_motor.State, FaultedStateBase).Faults = Faults
            Else
                Me.Faults.Remove(_motor.States(MotorState.MotorStateEnum.UltimateLimit))
            End If
        End Sub

        Public Overrides Sub XGrooveSwitchChanged()

            If _motor.Faults.XGrooveSwitch = Stagehand.SwitchState.Activated Then
                _faults.Add(Me)
                SetMotorState(MotorState.MotorStateEnum.XGroove)
                DirectCast(_motor.State, FaultedStateBase).Faults = Faults
            Else
                Me.Faults.Remove(_motor.States(MotorState.MotorStateEnum.XGroove))
            End If

        End Sub

        Public Overrides Sub LoadCellMismatch()
            If _motor.LoadCell.LoadCellIsMismatched Then
                _faults.Add(Me)
                SetMotorState(MotorState.MotorStateEnum.LoadCellMismatch)
                DirectCast(_motor.State, FaultedStateBase).Faults = Faults
            Else
                Me.Faults.Remove(_motor.States(MotorState.MotorStateEnum.LoadCellMismatch))
            End If

        End Sub

        Public Overrides Sub SLZMismatch()
            If _motor.Speed.SLZMismatch Then
                _faults.Add(Me)
                SetMotorState(MotorState.MotorStateEnum.SpeedLimitedZoneMismatch)
                DirectCast(_motor.State, FaultedStateBase).Faults = Faults
            Else
                Me.Faults.Remove(_motor.States(MotorState.MotorStateEnum.SpeedLimitedZoneMismatch))
            End If

        End Sub

        ''' <summary>
        ''' Both weight flags are tested on every call. When the motor is overweight, the second
        ''' test still runs on this same object and removes any Underweight entry. If both flags
        ''' were set, the motor would be moved to Overweight and then on to Underweight.
        ''' </summary>
        Public Overrides Sub LoadCellStateChanged()
            If _motor.LoadCell.MotorIsOverweight Then
                _faults.Add(Me)
                SetMotorState(MotorState.MotorStateEnum.Overweight)
                DirectCast(_motor.State, FaultedStateBase).Faults = Faults
            Else
                Me.Faults.Remove(_motor.States(MotorState.MotorStateEnum.Overweight))
            End If

            If _motor.LoadCell.MotorIsUnderweight Then
                _faults.Add(Me)
                SetMotorState(MotorState.MotorStateEnum.Underweight)
                DirectCast(_motor.State, FaultedStateBase).Faults = Faults
            Else
                Me.Faults.Remove(_motor.States(MotorState.MotorStateEnum.Underweight))
            End If

        End Sub

        Public Overrides Sub AllStopInterlockChanged()
            If _motor.Faults.AllStopInterlock = Stagehand.SwitchState.Activated Then
                _faults.Add(Me)
                SetMotorState(MotorState.MotorStateEnum.AllStopInterlock)
                DirectCast(_motor.State, FaultedStateBase).Faults = Faults
            Else
                Me.Faults.Remove(_motor.States(MotorState.MotorStateEnum.AllStopInterlock))
            End If
        End Sub

        Public Overrides Sub SlzAbortChanged()
            If _motor.Faults.SlzAbort = Stagehand.SwitchState.Activated Then
                _faults.Add(Me)
                SetMotorState(MotorState.MotorStateEnum.SpeedLimitedZoneAbort)
                DirectCast(_motor.State, FaultedStateBase).Faults = Faults
            Else
                Me.Faults.Remove(_motor.States(MotorState.MotorStateEnum.SpeedLimitedZoneAbort))
            End If
        End Sub

#End Region

#End Region

#Region "UI"

        ''' <summary>
        ''' The setter replaces the reference rather than copying the set, which is how the handlers
        ''' above make consecutive fault states share one collection.
        ''' </summary>
        Public Property Faults() As HashSet(Of FaultedStateBase)
            Get
                Return _faults
            End Get
            Set(newValue As HashSet(Of FaultedStateBase))
                _faults = newValue
            End Set
        End Property


#End Region

#Region "Internal State Changes"

        ''' <summary>
        ''' Removes clearedState and then picks the next state. If any states remain, the last one
        ''' the set enumerates becomes current; otherwise the motor goes to Idle when connected or
        ''' to Disconnected when not. The restored state is assigned directly, not through
        ''' SetMotorState, and is not given the set here. For example, the set {DriveFault,
        ''' BrakeFault} with clearedState BrakeFault leaves {DriveFault}, and DriveFault becomes the
        ''' state.
        ''' </summary>
        Protected Overridable Sub FallBackToFaultedOrIdle(clearedState As FaultedStateBase)
            _faults.Remove(clearedState)
            If _faults.Count > 0 Then
                _motor.State = _faults.Last()
            ElseIf _motor.Connection.Status = ConnectionState.Connected Then
                SetMotorState(MotorState.MotorStateEnum.Idle)
                ' A FirmwareVersion of -1 triggers a hardware version request after the motor
                ' enters Idle.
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
