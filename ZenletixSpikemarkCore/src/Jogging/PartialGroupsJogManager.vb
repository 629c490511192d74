' Jogs a chosen subset of motors that belong to motor groups, through the group logic of
' GroupsJogManager. SetStagehandsToJog collects the chosen motors and the distinct groups they
' belong to. PrepJog deactivates the active group members that were not chosen, polls for motors
' still soft stopping, and then runs the base group prep. EndJog runs the base end and then
' reactivates exactly the motors that PrepJog switched off. The _unusedMotorsToReactivate list is
' the state these two steps share.
Namespace Jogging
    Public Class PartialGroupsJogManager
        Inherits GroupsJogManager

        Private _motors As List(Of Motor)
        ''' <summary>
        ''' Starts empty, so an EndJog with no PrepJog before it reactivates nothing.
        ''' </summary>
        Private _unusedMotorsToReactivate As List(Of Motor) = New List(Of Motor)

        Public Sub New(stagehandList As IdentityStagehandList)
            MyBase.New(stagehandList)
        End Sub

        Protected Overrides Sub SetStagehandsToJog(ByVal stagehandList As IdentityStagehandList)
            If Not stagehandList.IsPartialGroups Then
                Throw New ArgumentException("PartialGroupsJogManager only operates on Partial Motor Groups")
            End If

            SetStagehands(stagehandList)

            _motors = New List(Of Motor)
            Dim _groups As New List(Of MotorGroup)

            For Each stagehand As Stagehand In Stagehands.Items
                Dim motor As Motor = DirectCast(stagehand, Motor)

                _motors.Add(motor)

                Dim group As MotorGroup = Stagehands.MotorGroupProvider.GetGroupMotorFromChildMotor(motor)

                ' Two chosen motors from one group add that group once, and groups keep the order
                ' in which they were first seen.
                If Not _groups.Contains(group) Then
                    _groups.Add(group)
                End If
            Next

            Groups = Collections.Immutable.ImmutableList(Of MotorGroup).Empty.AddRange(_groups)
        End Sub

        Public Overrides Sub PrepJog()
            ' The unused motors are deactivated before the wait and before the base prep.
            DeactivateUnusedGroupMotors()
            WaitForIdle()

            MyBase.PrepJog()
        End Sub

        Public Overrides ReadOnly Property JoggingPosition As String
            Get
                Return FormatMultiplePositions(JoggingPositions)
            End Get
        End Property

        Public Overrides ReadOnly Property JoggingPositions As List(Of Position)
            Get
                Return _motors.Select(Function(motor) motor.Position).ToList
            End Get
        End Property

        Public Overrides Sub EndJog()
            ' The group jog is ended first, and only then are the sidelined motors made active
            ' again.
            MyBase.EndJog()

            ReactivateUnusedGroupMotors()
        End Sub

        Private Sub DeactivateUnusedGroupMotors()
            ' Replaced on each call, so it holds only the motors deactivated by the latest
            ' PrepJog.
            _unusedMotorsToReactivate = New List(Of Motor)

            'OnlyGUI NEEDS TO SET THE ACTIVE STATE FOR ALL MOTORS IN USED GROUP. SINCE THIS METHOD GOES THROUGH ALL MOTORS IN USED GROUP.
            'THE UNUSED MOTORS IN USED GROUP CAN HAVE ACTIVE = FALSE WHEN WE START JOGGING. SYS NEEDS TO MAKE SURE WE REACTIVE THE MOTORS 
            'WE DEACTIVE IN THIS METHOD WHEN WE FINISH JOGGING
            For Each group In Groups
                For Each motor In group.Motors
                    ' Only motors that were active are recorded, so a motor that was already
                    ' inactive stays inactive after EndJog.
                    If Not _motors.Contains(motor) AndAlso motor.Active Then
                        motor.Active = False

                        _unusedMotorsToReactivate.Add(motor)
                    End If
                Next
            Next
        End Sub

        Private Sub ReactivateUnusedGroupMotors()
            For Each motor In _unusedMotorsToReactivate
                motor.Active = True
            Next
        End Sub

        ''' <summary>
        ''' Each pass requests a status update from every motor in Stagehands.PartialGroups and
        ''' notes whether any is in the SoftStopping state object. Passes repeat while one was
        ''' found, up to 11 passes, because count is tested after it is incremented.
        ''' </summary>
        Private Sub WaitForIdle()
            Dim count As Integer = 0
            Dim isSoftStopping As Boolean

            Do
                count += 1

                isSoftStopping = False


                For Each motor As Motor In Stagehands.PartialGroups
                    If motor.State Is motor.States(MotorStates.MotorState.MotorStateEnum.SoftStopping) Then
                        isSoftStopping = True
                    End If

                    motor.RequestStatusUpdate()
                Next
            Loop While isSoftStopping AndAlso count <= 10
        End Sub
    End Class
End Namespace
