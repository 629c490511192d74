' Group jog state for forward motion. A speed change is scaled and sent as a synchronized jog
' message, unless it asks for zero speed or direction 0. Those cases go to a new
' GroupGroupJoggingStopped or GroupGroupJoggingReverse, which then processes the same call.
Imports ZENLETIX.Logging

Namespace MotorStates.GroupStates
    Public Class GroupGroupJoggingForward : Inherits GroupGroupJoggingBase

        Public Sub New(mg As MotorGroup)
            MyBase.New(mg)
        End Sub

        Public Overrides Sub BeginChangeJogSpeed(direction As Integer, speed As Double)

            If IsStoppingIllegalJog() Then
                Exit Sub
            End If

            If Doubles.IsZero(speed) Then
                _group.State = New GroupGroupJoggingStopped(_group)
                _group.State.BeginChangeJogSpeed(direction, speed)
                Exit Sub
            End If

            ' Only direction 0 switches; any other value keeps jogging forward and is sent as
            ' given.
            If direction = 0 Then
                _group.State = New GroupGroupJoggingReverse(_group)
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
                Return "GroupGroupJoggingFwd"
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return $"{_group.Name} Group Jogging Forward"
        End Function


    End Class

End Namespace
