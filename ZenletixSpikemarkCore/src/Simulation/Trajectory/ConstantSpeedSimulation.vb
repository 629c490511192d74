' Models motion from a start position to an end position at a fixed speed, starting at a given
' millisecond, and reports position, velocity and end time. Speed is stored as a magnitude and
' signed on read by direction, so end time and position follow from distance over signed speed.
Namespace Simulation.Trajectory

    Public Class ConstantSpeedSimulation
        Public Sub New()
        End Sub

        Public Property StartingPosition As Double

        Public Property EndingPosition As Double

        Public Property StartingTimeMS As Integer

        Public Property Speed As Double
            Get
                ' The sign comes from direction: start 10, end 4, stored 2 gives -2.
                If EndingPosition < StartingPosition Then Return -_speed
                Return _speed
            End Get
            Set(value As Double)
                If Math.Abs(value - _speed) < 1.0E-16 Then Return
                _speed = Math.Abs(value)
            End Set
        End Property

        Public Overridable Function GetEndTimeMS() As Integer
            ' With zero speed the end time is Integer.MaxValue, so the position stays at
            ' StartingPosition.
            If Math.Abs(Speed - 0.0) < 1.0E-16 Then Return Integer.MaxValue
            Dim time As Double = GetTotalDistance() / Speed
            ' Example: start 1000 ms, distance 6, speed 2 gives 3 s, so the end time is 4000 ms.
            Return CInt(StartingTimeMS + (time * 1000.0))
        End Function

        Public Overridable Function GetTotalDistance() As Double
            Return EndingPosition - StartingPosition
        End Function

        Public Overridable Function GetVelocityAtMillisecond(millisecond As Integer) As Double
            Return Speed
        End Function

        Public Overridable Function GetPositionAtMillisecond(millisecond As Integer) As Double
            ' Clamping stops the position at EndingPosition after arrival. Times before the start
            ' are not clamped.
            millisecond = Math.Min(millisecond, GetEndTimeMS)
            Dim distance As Double = Speed * GetDeltaSeconds(millisecond)
            Return StartingPosition + distance
        End Function

        Private Function GetDeltaSeconds(millisecond As Integer) As Double
            Return (millisecond - StartingTimeMS) / 1000.0
        End Function

        Private _speed As Double
    End Class

End Namespace
