' Shared base for the forward and reverse move-to-position states. It keeps a gate that allows one
' trajectory request in flight, a single saved target, and trajectory building from the motor's
' default speed and acceleration. Subclasses send a target only while the gate is open and close
' it on send. While it is closed they save the newest target, and they reopen the gate when the
' run ends. Every state change made through SetMotorState here resets the gate.
Namespace MotorStates
    Public MustInherit Class MoveToPositionBase
        Inherits Running

        ''' <summary>
        ''' Holds True while no trajectory sent by this state is waiting for its run to end.
        ''' </summary>
        Private _readyToProcessNextPositionRequest As Object
        ''' <summary>
        ''' Only the newest target is kept; a later request made while the gate is closed overwrites
        ''' an earlier one.
        ''' </summary>
        Private _savedPositionToRun As Double
        Private _needToRunSavedPosition As Boolean

        Public Sub New(motor As Motor)
            MyBase.New(motor)
            ' A new instance starts with the gate open and nothing queued.
            Me._readyToProcessNextPositionRequest = True
            Me._needToRunSavedPosition = False
        End Sub

        Public Overrides Sub AbortVelocityJog()
            Me._motor.AbortMotion()
            SetMotorState(MotorState.MotorStateEnum.Idle)
        End Sub

        Public Overrides Sub AbortGroupJog()
            ' Base handling runs first. Motion is then aborted and group motion disabled before
            ' the motor leaves for Idle.
            MyBase.AbortGroupJog()
            Me._motor.AbortMotion()
            Me._motor.HardwareInfo.PlatformMotionTrait.DisableGroupMotion()
            SetMotorState(MotorState.MotorStateEnum.Idle)
        End Sub

        Public Property ReadyToProcessNextPositionRequest As Boolean
            Get
                Return Me._readyToProcessNextPositionRequest
            End Get
            Set(value As Boolean)
                If value <> Me._readyToProcessNextPositionRequest Then
                    Me._readyToProcessNextPositionRequest = value
                End If
            End Set
        End Property

        Public Property SavedPositionToRun As Double
            Get
                Return Me._savedPositionToRun
            End Get
            Protected Set(value As Double)
                Me._savedPositionToRun = value
            End Set
        End Property

        Public Property NeedToRunSavedPosition As Boolean
            Get
                Return Me._needToRunSavedPosition
            End Get
            Protected Set(value As Boolean)
                Me._needToRunSavedPosition = value
            End Set
        End Property

        Protected Overrides Sub SetMotorState(newState As MotorState.MotorStateEnum)
            MyBase.SetMotorState(newState)
            ' State objects are kept in _motor.States and reused, so clearing the gate and the
            ' saved target on every transition keeps a stale queued position from replaying the
            ' next time this state is entered.
            Me.ReadyToProcessNextPositionRequest = True
            Me.NeedToRunSavedPosition = False
        End Sub

        ''' <summary>
        ''' includeAccel chooses between GenerateTrajectory and GenerateTrajectoryWithAnotherLoaded.
        ''' Both get the default speed, with the default acceleration used as both the acceleration
        ''' and the deceleration. Callers turn the result into a string with CStr and send it as the
        ''' request.
        ''' </summary>
        Protected Function GenerateTrajectory(position As Double, includeAccel As Boolean)
            Dim returnValue As Object
            If includeAccel Then
                returnValue = Me._motor.HardwareInfo.PlatformMotionTrait.GenerateTrajectory(position, Me._motor.Speed.DefaultValue, Me._motor.Speed.DefaultAccel, Me._motor.Speed.DefaultAccel)
            Else
                returnValue = Me._motor.HardwareInfo.PlatformMotionTrait.GenerateTrajectoryWithAnotherLoaded(position, Me._motor.Speed.DefaultValue, Me._motor.Speed.DefaultAccel, Me._motor.Speed.DefaultAccel)
            End If
            Return returnValue
        End Function

    End Class


End Namespace
