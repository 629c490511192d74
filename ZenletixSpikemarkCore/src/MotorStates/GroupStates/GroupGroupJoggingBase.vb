' Shared behaviour for the group jogging states: ending, soft-stopping and faulting a jog, plus
' the speed scaling and synchronized sending that subclasses use when the jog speed changes. Each
' exit path first sends commands to the motors and then installs a new state object: GroupIdle
' after an end or a soft stop, and GroupGroupFault after a fault. Child-motor events are ignored
' while jogging, and every status flag, IsRunning included, reads False.
Imports System.Collections.Generic
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore.Movements

Namespace MotorStates.GroupStates

    Public MustInherit Class GroupGroupJoggingBase : Inherits MotorState
        Protected _group As MotorGroup

        Public Sub New(mg As MotorGroup)
            MyBase.New(mg)
            _group = mg
        End Sub

#Region "Incoming State Transitions"

#Region "Instructions from Above"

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
                Return False
            End Get
        End Property

#End Region

#Region "Infrastructure"

#End Region

#Region "Incremental Moving."
        ''' <summary>
        ''' The children are soft-stopped first, and the synchronized stop in BeginEndJog follows.
        ''' </summary>
        Public Overrides Sub BeginSoftStop()
            _group.SoftStopChildren()
            BeginEndJog()
        End Sub

        ''' <summary>
        ''' The order is fixed. The stop message goes to all motors in one synchronized send, then
        ''' each active motor is told that the group jog has ended, then the switchboard stop is
        ''' scheduled, and only last does the group become GroupIdle. ActiveMotors(0) is read, so at
        ''' least one active motor is required.
        ''' </summary>
        Public Overrides Sub BeginEndJog()
            'For now there is only one platform type that supports Group Jogging and therefore only one way to GenerateSoftStopMessage
            Dim message As String = _group.ActiveMotors(0).HardwareInfo.PlatformMotionTrait.GenerateSoftStopMessage()
            _group.SendSynchronizedMessageToAll(message)

            For Each mot As Motor In _group.ActiveMotors
                mot.EndGroupJog()

            Next


            _group.HandleSwitchboard(MotorGroup.SwitchboardActionEnum.ScheduleStop)
            _group.State = New GroupIdle(_group)
        End Sub

        ''' <summary>
        ''' EndGroupMotion goes to every motor in Motors, not only the active ones. The new
        ''' GroupGroupFault has EndGroupFault called on it at once, which terminates the
        ''' switchboard.
        ''' </summary>
        Public Overrides Sub BeginGroupFault()
            ActivityLog.LogInfo(Me, "Group faulting 6, during a jog")
            For Each mot As Motor In _group.Motors
                mot.EndGroupMotion()
            Next
            _group.State = New GroupGroupFault(_group)
            _group.State.EndGroupFault()
        End Sub

        ''' <summary>
        ''' If jogging when not allowed to be grouped, stop the jog and return true.
        ''' Returns false when jogging is allowed.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Function IsStoppingIllegalJog()
            ' When True is returned, BeginEndJog has already made the group GroupIdle, so the
            ' calling state must exit at once.
            If _group.AllowedToBeGrouped Then
                Return False
            Else
                BeginEndJog()
                Return True
            End If
        End Function

        ''' <summary>
        ''' Maps a raw jog input into a band between the group's minimum and maximum jogging
        ''' percentages of Speed.Max. The input passes through CalculateNonLinearSpeed and is then
        ''' remapped from 0–127 into that band. For example, a Max of 200 with percentages 10 and 50
        ''' gives a band from 20 to 100.
        ''' </summary>
        Protected Function CalculateScaledSpeed(rawSpeed) As Double
            'Calculate the speed between the min and max speeds for jogging
            Dim minSpeed As Double = (_group.Speed.MinJoggingPercentage / 100) * _group.Speed.Max
            Dim maxSpeed As Double = (_group.Speed.MaxJoggingPercentage / 100) * _group.Speed.Max
            Dim scaledSpeed As Double = Speed.RemapValueToNewRange(_group.CalculateNonLinearSpeed(rawSpeed), 0, 127, minSpeed, maxSpeed)

            ' An input within 0.001 of zero yields 0.0001 instead of the remapped value.
            If Math.Abs(rawSpeed - 0) < 0.001 Then
                scaledSpeed = 0.0001
            End If

            Return scaledSpeed
        End Function

        Protected Sub SendSynchronizedJogMessage(direction As Integer, speed As Double)

            Dim synMessage As Dictionary(Of IConnection, String) = _group.BuildGroupSyncDictionary("GetJogMessage", direction, speed)
            ' If no dictionary is built, nothing is sent and the child states are left unchanged.
            If synMessage IsNot Nothing Then
                _group.SendSynchronizedMessage(synMessage)


                ' The child states are updated only after the synchronized send has gone out.
                For Each mot As Motor In _group.ActiveMotors
                    mot.State.BeginChangeGroupJogSpeed(direction, speed)
                Next
            End If
        End Sub


#End Region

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
