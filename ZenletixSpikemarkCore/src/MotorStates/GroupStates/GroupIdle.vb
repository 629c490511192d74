' Idle state for a motor group, built on the single-motor Idle. Loading, jogging and incremental
' moves are overridden with group versions that first require AllowedToBeGrouped, then drive the
' child motors and move the group into a new loaded, jogging or incremental-movement state.
' Jogging has two phases: BeginStartJog starts the switchboard and each active motor's group jog,
' and EndStartJog sends the finishing message and enters GroupGroupJoggingStopped. Members not
' overridden here, such as the mode changes, come unchanged from Idle, and child-motor events are
' ignored.
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore.DataTypes
Imports Zenletix.SpikemarkCore.Enumerations
Imports Zenletix.SpikemarkCore.Movements

Namespace MotorStates.GroupStates
    Public Class GroupIdle : Inherits Idle

        Dim _group As MotorGroup


        Public Sub New(mg As MotorGroup)
            MyBase.New(mg)
            _group = mg
        End Sub


#Region "Incoming State Transitions"

#Region "Instructions From Above"

#Region "Repairable things are reverted to their parent states when needed"

        ''' <summary>
        ''' When grouping is not allowed, the request is dropped silently. The movement must be a
        ''' BaseGroupMovement, or the CType throws InvalidCastException. Here the group only records
        ''' the movement as pending and asks the children to load.
        ''' </summary>
        Public Overrides Sub BeginLoadMovement(move As Movement)

            If _group.AllowedToBeGrouped Then
                _group.PendingMovement = move
                CType(move, BaseGroupMovement).LoadChildren()
            End If
        End Sub

        ''' <summary>
        ''' The pending movement becomes both the loaded and the current movement before the switch,
        ''' and GroupMoveLoaded then gets its own EndLoadMovement call.
        ''' </summary>
        Public Overrides Sub EndLoadMovement()

            ActivityLog.LogInfo(Me, "Movement loaded")
            _group.LoadedMovement = _group.PendingMovement
            _group.CurrentMovement = _group.PendingMovement
            _group.State = New GroupMoveLoaded(_group)
            _group.State.EndLoadMovement()

        End Sub

#Region "Manual Jogging"
        Public Overrides Sub BeginStartJog(direction As Integer)
            If Not _group.AllowedToBeGrouped Then
                Exit Sub
            End If

            _group.HandleSwitchboard(MotorGroup.SwitchboardActionEnum.StartSwitchboard)
            ' Every active motor is started with the group's default acceleration.
            Dim accel As Double = _group.Speed.DefaultAccel

            For Each mot As Motor In _group.ActiveMotors
                mot.StartGroupJog(direction, accel)
            Next

        End Sub

        Public Overrides Sub EndStartJog()
            ' The message is built from the first active motor's platform trait and sent to all
            ' motors, so at least one active motor must exist.
            Dim message As String = _group.ActiveMotors(0).HardwareInfo.PlatformMotionTrait.GetFinishInitingGroupJogMessage()
            _group.SendSynchronizedMessageToAll(message)
            _group.State = New GroupGroupJoggingStopped(_group)
        End Sub

#End Region

#Region "Incremental Moving"

        ''' <summary>
        ''' The delay is passed unchanged to GroupIncrementalMovement. A group that is not allowed
        ''' to be grouped stays idle.
        ''' </summary>
        Public Overrides Sub BeginIncrementalMove(offset As Double, Optional delayStartMS As Integer = 700)
            If _group.AllowedToBeGrouped Then
                _group.State = New GroupIncrementalMovement(_group)
                _group.State.BeginIncrementalMove(offset, delayStartMS)
            End If
        End Sub

#End Region

#End Region

#Region "Infrastructure"

        ''' <summary>
        ''' Only a switchboard stop is scheduled; the group stays in GroupIdle rather than moving to
        ''' GroupGroupFault.
        ''' </summary>
        Public Overrides Sub BeginGroupFault()
            ActivityLog.LogInfo(Me, "Group faulting 5")
            _group.HandleSwitchboard(MotorGroup.SwitchboardActionEnum.ScheduleStop)
        End Sub

#End Region

#End Region

#End Region

#Region "UI"

        Public Overrides ReadOnly Property StateName() As String
            Get
                Return "GroupIdle"
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return $"{_group.Name} Idle"
        End Function

#End Region

#Region "Child Motor Changes"

        Public Overrides Sub LimitSwitchesChanged()
        End Sub

        Public Overrides Sub UltimateLimitSwitchChanged()
        End Sub

        Public Overrides Sub XGrooveSwitchChanged()
        End Sub

        Public Overrides Sub DriveFaultChanged()
        End Sub

        Public Overrides Sub BrakeFaultChanged()
        End Sub

        Public Overrides Sub ExternalFaultChanged()
        End Sub

        Public Overrides Sub FwdInterlockChanged()
        End Sub

        Public Overrides Sub RevInterlockChanged()
        End Sub

        Public Overrides Sub AllStopInterlockChanged()
        End Sub

        Public Overrides Sub EStopChanged(stopped As Boolean)
        End Sub


        Public Overrides Sub PositionChanged()
        End Sub

        Public Overrides Sub PositionReset()
        End Sub

        Public Overrides Sub PositionScaleChanged()
        End Sub

        Public Overrides Sub LoadCellStateChanged()
        End Sub

        Public Overrides Sub LoadCellMismatch()
        End Sub

#End Region

    End Class
End Namespace
