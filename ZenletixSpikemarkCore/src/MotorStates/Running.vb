Imports Zenletix.SpikemarkCore.Movements

Namespace MotorStates
    ''' <summary>
    ''' Base for all running states. Only IsRunning is True. It holds the flag for a run command
    ''' that has been sent but not yet confirmed.
    ''' </summary>
    Public MustInherit Class Running
        Inherits MotorState

        ''' <summary>
        ''' Set in PrepToRunMove and cleared in OnEndRunMovement. The strict timing state ignores
        ''' MovementTimeExpired while this is True.
        ''' </summary>
        Protected _runCommandStartedButNotConfirmed As Boolean = False

        Public Sub New(motor As Motor)
            MyBase.New(motor)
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
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property IsComplete As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property IsFaulted As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Loads movement while another is running.
        ''' Called by BeginRunMovement(). DOES NOT CHANGE MOTOR STATES!
        ''' </summary>
        ''' <param name="move">Movement to be loaded.</param>
        ''' <remarks>
        ''' This should not change actual motor states because we need the states change
        ''' to RunningFwdTargetTolerance when the running movement has finished, at which time
        ''' we should transition to RunningFwdTargetTolerance and *not* to RunningFwdTargetToleranceWithAnotherMovementLoaded.
        ''' Actually what do we want to happen?  Do we want to create substates for "Running without another load ready" and
        ''' "Running with another load ready?"  When the running movement ends do we want to create more complicatations?
        ''' I started trying to do this as motor states, but I think it is better served by just having a motor boolean called
        ''' "movement is loaded".  Then at the end of a run a similar boolean called "NextMovementIsLoading" will be set.
        ''' 
        ''' Could setting the states also cause problems for users?  What would the user do on entering
        ''' RunningFwdTargetToleranceWithAnotherMovementLoaded?  Would they press start or load?
        ''' If the load button gets enabled only when the movement at the end of the run is unloaded,
        ''' I think the user would just not press load or would confusedly press it, get an error and then not press it.
        ''' 
        ''' </remarks>
        Public Overrides Sub BeginLoadMovement(move As Movement)
            ' The target position is invalidated before the move becomes pending and is loaded
            ' alongside the running one.
            move.Position.InvalidateValue()
            Me._motor.PendingMovement = move

            Me._motor.HardwareInfo.PlatformMotionTrait.LoadTrajectoryWithAnotherRunning(move)
        End Sub

        ''' <summary>
        ''' Loads movement while another is running.
        ''' </summary>
        Public Overrides Sub EndLoadMovement()
            ' Only LoadedMovement changes here. CurrentMovement keeps the running move until
            ' OnEndRunMovement copies it over.
            Me._motor.LoadedMovement = Me._motor.PendingMovement
            'transition happens in EndRunMovement()
        End Sub

        Public Overrides Sub EndSoftStop()
            SetMotorState(MotorState.MotorStateEnum.SoftStopping)
        End Sub

        Public Overrides Sub ExcessivePositionError()
            ' The motor is killed only when the platform reports a position error; otherwise the
            ' call does nothing.
            If Me._motor.HardwareInfo.PlatformMotionTrait.IsPositionError Then
                MyBase.KillAndDisableMotor()
                MyBase.SetMotorState(MotorState.MotorStateEnum.PositionError)
            End If
        End Sub

        Public Overrides Sub BeginUpdateSpeed(accel As Double, decel As Double, speed As Double, targetPosition As Double)
            Me._motor.HardwareInfo.PlatformMotionTrait.UpdateSpeed(accel, decel, speed, targetPosition)
        End Sub

        Public Overrides Sub EndUpdateSpeed()

        End Sub

        Protected Sub OnBeginRunMovement()
            ' Preparation comes before enable and start. This way the position error is cleared
            ' and the filter and position error settings are loaded before motion begins.
            PrepToRunMove()

            'if the motor is disabled, Enable the motor and start the movement
            Me._motor.HardwareInfo.PlatformMotionTrait.EnableAxis()
            Me._motor.HardwareInfo.PlatformMotionTrait.StartMotion()
        End Sub

        Protected Sub PrepToRunMove()
            Me._motor.HardwareInfo.PlatformMotionTrait.ClearPositionErrorWhileRunning()
            'let the brake control know soon that the run command has been issued
            Me._runCommandStartedButNotConfirmed = True
            ' The PID filter is loaded only when it is not already loaded.
            If Not Me._motor.PidTuning.FilterLoaded Then
                Me._motor.HardwareInfo.PlatformMotionTrait.LoadPIDFilter()
            End If
            Me._motor.HardwareInfo.PlatformMotionTrait.LoadPositionError()  'this must be done *after* the load movement
        End Sub

        ''' <summary>
        ''' If running to target, move to "running" state with substate "Target Tolerance" or "final Position."
        ''' if not tolerance seeking, move to final position.
        ''' </summary>
        Protected Overridable Sub OnEndRunMovement()
            ' The loaded move becomes the current one before the direction is worked out from it.
            Me._motor.CurrentMovement = Me._motor.LoadedMovement

            ' A target equal to the present position counts as reverse. For example, a target of
            ' 5000 is reverse from 6000 and forward from 4000.
            Dim isForward As Boolean = (Me._motor.CurrentMovement.Position.Value > Me._motor.Position.Value)
            Dim target As Double = Me._motor.CurrentMovement.Position.Value
            Dim position As Double = Me._motor.Position.Value

            ' Strict timing mode selects the strict-timing running states. Otherwise the
            ' target-tolerance states are used.
            If Me._motor.StrictTimingMode Then
                If Not isForward Then
                    SetMotorState(MotorState.MotorStateEnum.RunningRevStrictTiming)
                Else
                    SetMotorState(MotorState.MotorStateEnum.RunningFwdStrictTiming)
                End If

            Else
                If isForward Then
                    SetMotorState(MotorState.MotorStateEnum.RunningFwdTargetTolerance)
                Else
                    SetMotorState(MotorState.MotorStateEnum.RunningRevTargetTolerance)
                End If
            End If

            Me._runCommandStartedButNotConfirmed = False
            'let the motor get polled much quicker, now that the brake is released and the motor is going fast
            Me._motor.DetailStatus.SetTrajectoryToIncomplete()
            ' PositionChanged goes to the state just set, not to this one.
            Me._motor.State.PositionChanged()
        End Sub

        Protected Sub SetMotorToIdleAndReload()
            Dim move As Movement
            ' PendingMovement is set at begin-load and LoadedMovement at end-load. A differing
            ' pending move is a load that has not finished, and it is the one reloaded.
            If Not (Me._motor.PendingMovement Is Me._motor.LoadedMovement) Then
                move = Me._motor.PendingMovement
            Else
                move = Me._motor.LoadedMovement
            End If
            ' Idle is set before LoadMovement, so the reload starts from Idle.
            SetMotorState(MotorState.MotorStateEnum.Idle)

            Me._motor.LoadMovement(move)
        End Sub


    End Class
End Namespace
