' Group jog state entered after a group jog has been initialised, while no speed is commanded. A
' nonzero speed with direction 0 or 1 moves the group to the reverse or forward state, which then
' handles the same call.
Imports ZENLETIX.Logging

Namespace MotorStates.GroupStates
    Public Class GroupGroupJoggingStopped
        Inherits GroupGroupJoggingBase

        Public Sub New(mg As MotorGroup)
            MyBase.New(mg)
        End Sub

        Public Overrides Sub BeginChangeJogSpeed(direction As Integer, speed As Double)
            If IsStoppingIllegalJog() Then
                Exit Sub
            End If
            ' Computed before the zero test so that the zero branch can send it. A raw 0 becomes
            ' 0.0001, and the group stays stopped.
            Dim scaledSpeed As Double = CalculateScaledSpeed(speed)

            'Change jog speed to 0
            If Doubles.IsZero(speed) Then
                SendSynchronizedJogMessage(direction, scaledSpeed)
                Exit Sub
            End If


            If direction = 0 Then
                _group.State = New GroupGroupJoggingReverse(_group)

            End If
            If direction = 1 Then
                _group.State = New GroupGroupJoggingForward(_group)

            End If
            ' Other directions are dropped, with no message and no state change. Otherwise the new
            ' state rescales the raw speed itself.
            If direction <> 0 AndAlso direction <> 1 Then
                Exit Sub
            End If
            _group.State.BeginChangeJogSpeed(direction, speed)

        End Sub

        Public Overrides Sub EndChangeJogSpeed()
            'do nothing

        End Sub

        Public Overrides ReadOnly Property StateName() As String
            Get
                Return "GroupGroupJoggingStopped"
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return $"{_group.Name} Group Jogging Stopped"
        End Function

    End Class

End Namespace
