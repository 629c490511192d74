' Group jog state for reverse motion, mirroring the forward state. Zero speed is handed to a new
' GroupGroupJoggingStopped and direction 1 to a new GroupGroupJoggingForward; anything else is
' scaled and sent as a synchronized jog message.
Imports ZENLETIX.Logging

Namespace MotorStates.GroupStates

    Public Class GroupGroupJoggingReverse : Inherits GroupGroupJoggingBase

        Public Sub New(mg As MotorGroup)
            MyBase.New(mg)
        End Sub

        Public Overrides Sub BeginChangeJogSpeed(direction As Integer, speed As Double)

            If IsStoppingIllegalJog() Then
                Exit Sub
            End If

            'if we want to stop, stop
            If Doubles.IsZero(speed) Then
                _group.State = New GroupGroupJoggingStopped(_group)
                _group.State.BeginChangeJogSpeed(direction, speed)
                Exit Sub
            End If
            ' Only direction 1 switches; any other value, including 0, keeps jogging in reverse.
            If direction = 1 Then
                _group.State = New GroupGroupJoggingForward(_group)

                _group.State.BeginChangeJogSpeed(direction, speed)

                Exit Sub
            End If


            Dim scaledSpeed As Double = CalculateScaledSpeed(speed)
            SendSynchronizedJogMessage(direction, scaledSpeed)

        End Sub

        Public Overrides Sub EndChangeJogSpeed()
            'do nothing

        End Sub

        Public Overrides ReadOnly Property StateName() As String
            Get
                Return "GroupGroupJoggingRev"
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return $"{_group.Name} Group Jogging Reverse"
        End Function

    End Class

End Namespace
