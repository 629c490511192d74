Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.Stagehand

Namespace MotorStates
    ''' <summary>
    ''' Forward position move state. A target behind the motor hands off to MoveToPositionRev.
    ''' </summary>
    Public Class MoveToPositionFwd
        Inherits MoveToPositionBase

        Private _cachedPosition As Object = 0.0

        Public Sub New(motor As Motor)
            MyBase.New(motor)
        End Sub

        ''' <summary>
        ''' Moves the motor to a new Position.
        ''' If the new position is Behind the Current Position
        '''    First Stop the motor in Current Position and Set the motor state to MoveToPositionRev
        '''    Make the motor move to the new Position in reverse mode
        ''' If the New Position is ahead of current Position
        '''    if FwdLimitSwitch is activated, set the motor state to Forward Limit mode
        '''    else
        '''       When the motor is not busy, send the new position and velocity to the motor
        '''          (Some motors have 2 buffers, so it may not be busy when a new position is issued)
        ''' </summary>
        ''' <param name="newPosition">specifies the Position to which this method moves the motor</param>
        Public Overrides Sub BeginMoveToPosition(newPosition As Double, Optional needsToSendAccel As Boolean = False)
            ' A target behind the motor switches to MoveToPositionRev and resends the request
            ' there. An equal target stays forward.
            If (newPosition < Me._motor.Position.Value) Then
                'moving backwards, so stay in move to position mode
                SetMotorState(MotorState.MotorStateEnum.MoveToPositionRev)
                Me._motor.State.BeginMoveToPosition(newPosition)
            ElseIf Me._motor.Faults.FwdLimitSwitch = SwitchState.Activated Then
                SetMotorState(MotorState.MotorStateEnum.ForwardLimit)
            Else
                Me._cachedPosition = newPosition
                ' While a trajectory is in flight, the newest target replaces any saved one and is
                ' run from EndRunMovement.
                If Me.ReadyToProcessNextPositionRequest Then
                    ' A target past MaxForward becomes the current position. For example, with
                    ' MaxForward 9000 and position 6000, a request of 9500 becomes 6000, while
                    ' 8000 is sent unchanged.
                    newPosition = If((newPosition > Me._motor.Position.MaxForward) AndAlso (newPosition > Me._motor.Position.Value), Me._motor.Position.Value, newPosition)
                    Dim trajectory As Object = GenerateTrajectory(newPosition, needsToSendAccel)
                    ' The gate is closed before sending. It reopens in EndRunMovement or on any
                    ' state change.
                    Me.ReadyToProcessNextPositionRequest = False
                    Me.NeedToRunSavedPosition = False
                    ' LastCommandedPosition holds the clamped value, not the requested one.
                    Me._motor.Position.LastCommandedPosition = newPosition
                    Me._motor.Connection.IssueRequestNow(CStr(trajectory))
                Else
                    Me.SavedPositionToRun = newPosition
                    Me.NeedToRunSavedPosition = True
                End If
            End If
        End Sub

        ''' <summary>
        ''' Loads movement while another is running.
        ''' </summary>
        Public Overrides Sub EndLoadMovement()
            ' In this state, ending a load starts the run instead of only recording the loaded
            ' move.
            OnBeginRunMovement()
        End Sub

        ''' <summary>
        ''' If another move is pending, reload that move.
        ''' </summary>
        ''' <remarks>
        ''' Close shave - originally I call BeginMoveToPosition() before setting ReadyToProcessNextPositionRequest to true.
        ''' This meant that it appeared in BurnThemMotorTest that BMTP and EMTP were getting stuck in a loop.
        ''' I had disabled polling in fast jogging, so BMTP4 was moving around the press, but
        ''' a request was pending,so BMTP5 got called, but was delayed waiting for the move to <5000 position.  EMTP5 was called
        ''' immediately after BMTP5 as it should be because there is no moving to consider.  RTP was changed from FWD to REV
        ''' which it should because the target was < 5000.  So EMTP5 would return while in Reverse mode and BMTP5 from two ticks ago
        ''' would cause RMTP to Move to 5000 in fwd while the loop was already set to move 5000 reverse by the last tick.  This thrashed
        ''' between fwd and rev until the motor was nearly destroyed.
        ''' Probably the fix here is that when RTP is set to reverse, the loop drops the extra negative since it is already in reverse state?
        ''' or on RTP, the loop realizes the motor is at 4888 coming from 6000, so ignores the REV RTP request?
        ''' </remarks>
        Public Overrides Sub EndRunMovement()
            ' This must stay before the replay. With the gate still closed, the saved target would
            ' only be saved again and never sent.
            Me.ReadyToProcessNextPositionRequest = True
            If Me.NeedToRunSavedPosition Then
                ' Direction is judged again at replay, so a saved target now behind the motor
                ' switches to reverse.
                BeginMoveToPosition(Me.SavedPositionToRun)
            End If
        End Sub

        ''' <summary>
        ''' Left empty so that a finished position move does not take on the running states the base
        ''' would choose.
        ''' </summary>
        Protected Overrides Sub OnEndRunMovement()

        End Sub

        Public Overrides Sub LimitSwitchesChanged()
            If Me._motor.Faults.FwdLimitSwitch = SwitchState.Activated Then
                SetMotorState(MotorState.MotorStateEnum.ForwardLimit)
            End If
        End Sub

        ''' <summary>
        ''' Reverse interlock changes are ignored while moving forward.
        ''' </summary>
        Public Overrides Sub RevInterlockChanged()

        End Sub

        Public Overrides Sub BeginAutoMode()
            ' Leaving for auto mode stops the motor before going Idle.
            KillAndDisableMotor()
            SetMotorState(MotorState.MotorStateEnum.Idle)
        End Sub


        Public Overrides Sub ExcessivePositionError()
            ' Requires all three flags. Unlike Running, the motor is not killed here.
            If (Me._motor.DetailStatus.ExcessivePositionError And Me._motor.Position.AbortOnPositionError And Me._motor.DetailStatus.MotorOff) Then
                SetMotorState(MotorState.MotorStateEnum.PositionError)
            End If
        End Sub

        Public Overrides ReadOnly Property StateName As String
            Get
                Return NameOf(MoveToPositionFwd)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return "Move to position (Forward)"
        End Function
    End Class
End Namespace
