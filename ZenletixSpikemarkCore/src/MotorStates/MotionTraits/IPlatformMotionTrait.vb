' Motion control operations for a platform motor. They cover loading and generating trajectories,
' PID and position error setup, and enabling, starting, killing, disabling or soft stopping the
' axis. They also handle group and velocity jogging. Several commands come in pairs: a Sub that
' performs the action and a function that returns the matching message string.
Imports Zenletix.SpikemarkCore.Movements

Namespace MotorStates.MotionTraits
    Public Interface IPlatformMotionTrait

#Region "Properties"

        ''' <summary>
        ''' Determines whether the position error has occured.  This is done by comparing the actual node to
        ''' the commanded position as reported by the drive.
        ''' </summary>
        ReadOnly Property IsPositionError() As Boolean

#End Region

#Region "Methods"

        Sub ClearPositionError()

        Sub LoadTrajectory(ByVal move As MotorMovement)

        Sub LoadTrajectoryWithAnotherRunning(ByVal move As MotorMovement)

        Sub UpdateSpeed(ByVal accel As Double,
                        ByVal decel As Double,
                        ByVal speed As Double,
                        ByVal targetPosition As Double)

        ''' <summary>
        ''' The arguments are ordered position, speed, accel, decel, unlike UpdateSpeed, which takes
        ''' accel, decel, speed and then target position.
        ''' </summary>
        Function GenerateTrajectory(ByVal position As Double,
                                    ByVal speed As Double,
                                    ByVal accel As Double,
                                    ByVal decel As Double) As String

        ''' <summary>
        ''' Takes its arguments in the same order as GenerateTrajectory.
        ''' </summary>
        Function GenerateTrajectoryWithAnotherLoaded(ByVal position As Double,
                                                     ByVal speed As Double,
                                                     ByVal accel As Double,
                                                     ByVal decel As Double) As String

        Sub LoadPIDFilter()

        Sub LoadPositionError()

        Sub ClearPositionErrorWhileRunning()

        Sub EnableAxis()

        Sub StartMotion()

        Sub SwitchToManualControl()

        Sub KillAxis()

        Sub DisableAxis()

        Sub SoftStop()

        Function GenerateSoftStopMessage() As String

        Sub EnableGroupMotion()

        Sub DisableGroupMotion()

        ''' <summary>
        ''' Group and velocity jogs each have an accelerated start that takes an accel and a NoAccel
        ''' form that takes a new speed instead.
        ''' </summary>
        Sub BeginGroupJog(ByVal direction As Integer, ByVal accel As Double)

        Sub BeginVelocityJog(ByVal direction As Integer, ByVal accel As Double)

        Sub GroupJogNoAccel(ByVal direction As Integer, ByVal newSpeed As Double)

        Function GetGroupJogNoAccelMessage(ByVal direction As Integer, ByVal newSpeed As Double) As String

        Sub VelocityJogNoAccel(ByVal direction As Integer, ByVal newSpeed As Double)

        Function GetVelocityJogNoAccelMessage(ByVal direction As Integer, ByVal newSpeed As Double) As String

        Sub FinishInitingGroupJog()

        Function GetFinishInitingGroupJogMessage() As String

#End Region

    End Interface
End Namespace
