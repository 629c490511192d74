Namespace Simulation.Trajectory

    ''' <summary>
    ''' A change of speed at constant acceleration: from StartingSpeed at StartingTimeMS to
    ''' TargetSpeed, after which the speed stays at TargetSpeed. Speeds are signed; only the size of
    ''' Accel is used, its direction is always towards TargetSpeed. An infinite (or NaN) Accel
    ''' changes the speed at once, a zero Accel never changes it. Units are the caller's (position
    ''' units, per second, per second squared); times are milliseconds.
    ''' </summary>
    Public Class RampSimulation
        Public Sub New()
        End Sub

        Public Property StartingPosition As Double

        Public Property StartingSpeed As Double

        Public Property StartingTimeMS As Integer

        Public Property TargetSpeed As Double

        Public Property Accel As Double

        ''' <summary>
        ''' The first whole millisecond at or after the ramp's end; Integer.MaxValue when it never
        ''' ends.
        ''' </summary>
        Public Function GetEndTimeMS() As Integer
            Return CInt(Math.Min(Math.Ceiling(StartingTimeMS + GetRampSeconds() * 1000.0), Integer.MaxValue))
        End Function

        Public Function GetVelocityAtMillisecond(millisecond As Integer) As Double
            Dim seconds As Double = (CDbl(millisecond) - StartingTimeMS) / 1000.0
            If seconds <= 0 Then Return StartingSpeed
            If seconds >= GetRampSeconds() Then Return TargetSpeed
            Return StartingSpeed + GetSignedAccel() * seconds
        End Function

        Public Function GetPositionAtMillisecond(millisecond As Integer) As Double
            Dim seconds As Double = (CDbl(millisecond) - StartingTimeMS) / 1000.0
            If seconds <= 0 Then Return StartingPosition
            Dim rampSeconds As Double = GetRampSeconds()
            If seconds < rampSeconds Then
                Return StartingPosition + StartingSpeed * seconds + GetSignedAccel() * seconds * seconds / 2.0
            End If
            ' Past the ramp: the distance of the ramp itself, then TargetSpeed.
            Return StartingPosition + (StartingSpeed + TargetSpeed) / 2.0 * rampSeconds + TargetSpeed * (seconds - rampSeconds)
        End Function

        ''' <summary>
        ''' How long the change of speed takes, in seconds.
        ''' </summary>
        Private Function GetRampSeconds() As Double
            Dim speedChange As Double = Math.Abs(TargetSpeed - StartingSpeed)
            Dim size As Double = Math.Abs(Accel)
            If speedChange = 0 OrElse Double.IsNaN(size) OrElse Double.IsInfinity(size) Then Return 0
            If size = 0 Then Return Double.PositiveInfinity
            Return speedChange / size
        End Function

        Private Function GetSignedAccel() As Double
            Return If(TargetSpeed >= StartingSpeed, Math.Abs(Accel), -Math.Abs(Accel))
        End Function
    End Class

End Namespace
