' Jogs a set of ungrouped motors together, either by incremental position steps or in manual mode
' at a changing speed. SetStagehandsToJog validates the list and caches each stagehand as a Motor,
' and every other member works from that cache. PrepJog records each motor's current position as
' its start and zeroes the per-motor increment and the shared IncrementOffset.
' IncrementJogPosition then adds clamped steps on top of that start. EndJog puts the motors back
' in auto mode and re-bases the start at the position where each motor ended.
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore.MotorStates

Namespace Jogging
    Public Class MotorsJogManager
        Inherits BaseJogManager

        ''' <summary>
        ''' Stays Nothing until SetStagehandsToJog runs, so Motors, JoggingPositions and the jog
        ''' methods need that call first.
        ''' </summary>
        Private _motors As List(Of Motor)
        Private _isJogging As Boolean = False

        Public Sub New(stagehandList As IdentityStagehandList)
            MyBase.New(stagehandList)
        End Sub

        Protected Overrides Sub SetStagehandsToJog(ByVal stagehandList As IdentityStagehandList)
            ' Rejects any list that is not ungrouped motors before the casts below; an item that
            ' is not a Motor would still make DirectCast throw InvalidCastException.
            If Not stagehandList.IsUngroupedMotors Then
                Throw New ArgumentException("MotorsJogManager only operates on Ungrouped Motors")
            End If

            SetStagehands(stagehandList)

            ' A new list on each call, so a second call replaces the cached motors rather than
            ' appending to them.
            _motors = New List(Of Motor)

            For Each stagehand As Stagehand In Stagehands.Items
                _motors.Add(DirectCast(stagehand, Motor))
            Next
        End Sub

        Protected ReadOnly Property Motors As IList(Of Motor)
            Get
                Return _motors
            End Get
        End Property

        Public Overrides ReadOnly Property IncrementAmount As String
            Get
                ' One motor shows its absolute target with its unit symbol, e.g. start 10 and
                ' amount 2 give "12.00" followed by the symbol; several motors show only the
                ' shared offset, with no symbol.
                If Motors.Count = 1 Then
                    Dim motor As Motor = Motors.First
                    Return $"{motor.IncrementalJogStartPosition + motor.IncrementalJogIncrementAmount:F2}{motor.Position.Symbol}"
                Else
                    Return $"{IncrementOffset:F2}"
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property JoggingPosition As String
            Get
                If JoggingPositions.Count = 1 Then
                    Return FormatSinglePosition(JoggingPositions.First)
                Else
                    Return FormatMultiplePositions(JoggingPositions)
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property JoggingPositions As List(Of Position)
            Get
                Return _motors.Select(Function(motor) motor.Position).ToList
            End Get
        End Property

        ''' <summary>
        ''' Must run before IncrementJogPosition, because the steps are measured from the start
        ''' positions recorded here.
        ''' </summary>
        Public Overrides Sub PrepJog()
            SetIsJogging(True)

            For Each motor In Motors
                motor.IncrementalJogIncrementAmount = 0
                motor.IncrementalJogStartPosition = motor.Position.Value
            Next

            IncrementOffset = 0
        End Sub

        Public Overrides Sub StartJog(startSpeed As Integer)
            MyBase.StartJog(startSpeed)

            For Each motor In Motors
                motor.SetManualMode()
                ActivityLog.LogInfo(Me, "Starting motor jog")
            Next
        End Sub

        ''' <summary>
        ''' The same speed value goes to every motor; each motor applies its own nonlinear mapping.
        ''' </summary>
        Public Overrides Sub HandleNewJogSpeed(newSpeed As Integer)
            For Each motor In Motors
                motor.SetNonLinearManualSpeed(newSpeed)
            Next
        End Sub

        Public Overrides Sub IncrementJogPosition(increment As Double, Optional delayStartMS As Integer = 700)
            For Each motor In Motors
                ' The increment is clamped against every motor before any motor moves, and the
                ' clamped value is applied to all motors and to IncrementOffset. For example,
                ' start 10, amount 2, increment 1 and MaxForward
                ' 12.5 gives 13 > 12.5, so the increment becomes 0. A move back toward the limit
                ' is still allowed.
                If motor.IncrementalJogStartPosition + motor.IncrementalJogIncrementAmount + increment > motor.Position.MaxForward Then
                    increment = If(increment > 0, 0, increment)
                End If
                If motor.IncrementalJogStartPosition + motor.IncrementalJogIncrementAmount + increment < motor.Position.MinReverse Then
                    increment = If(increment < 0, 0, increment)
                End If
            Next

            For Each motor In Motors
                ' Every motor gets the same clamped increment, so all offsets from their own
                ' starts stay equal to IncrementOffset.
                motor.IncrementalJogIncrementAmount += increment
                motor.MoveToPosition(motor.IncrementalJogStartPosition + motor.IncrementalJogIncrementAmount)
            Next

            IncrementOffset += increment
        End Sub

        Public Overrides Sub EndJog()
            For Each motor In Motors
                motor.SetAutoMode()
                ' Re-basing here means a later jog measures from where the motor actually stopped,
                ' not from the old start.
                motor.IncrementalJogStartPosition = motor.Position.Value
                motor.IncrementalJogIncrementAmount = 0
            Next

            IncrementOffset = 0

            ' The base EndJog runs last, after every motor is already back in auto mode.
            MyBase.EndJog()
        End Sub


    End Class
End Namespace
