''' <summary>
''' Calculates MTM trajectory related values
''' </summary>
''' <remarks></remarks>
Public Class TrajectoryCalculation

#Region "Class Constructors"

    Public Sub New()

    End Sub

#End Region

#Region "Running Time Calculations"

    ''' <summary>
    ''' Calculates Running Time when device does not decelerate until target position
    ''' </summary>
    ''' <param name="startPosition"></param>
    ''' <param name="targetPosition"></param>
    ''' <param name="startSpeed"></param>
    ''' <param name="topSpeed"></param>
    ''' <param name="accel"></param>
    ''' <returns>running time</returns>
    ''' <remarks></remarks>
    Public Shared Function CalculateRunningTimeNoDeceleration(
                           startPosition As Double, targetPosition As Double, startSpeed As Double,
                           topSpeed As Double, accel As Double) As Double

        ' Start speed enters only the ramp. Example: distance 1000, start 0, top 100 and accel 50
        ' give a 2 s ramp over 100, then 900 / 100 = 9 s cruising, 11 s in all.
        Dim accelDistance, accelTime, cruisingTime, runningTime As Double
        Dim totalDistance As Double

        'If top speed is zero return zero
        If Math.Abs(topSpeed) < 0.00001 Then Return 0

        'If acceleration factor is 0 return 0
        If Math.Abs(accel) < 0.00001 Then Return 0

        'Get total distance
        totalDistance = Math.Abs(targetPosition - startPosition)

        'Find ramp time
        accelTime = CalculateRampTime(topSpeed, accel, startSpeed)

        'Find ramp distance
        accelDistance = CalculateRampDistance(topSpeed, accel, startSpeed)

        If accelDistance > totalDistance Then

            ' Time from rest under constant acceleration, from d = a·t²/2: distance 100 at accel
            ' 50 gives 2 s. A negative ratio gives NaN, which is returned as 0.
            Dim accelOnlyTime As Double = Math.Sqrt(2 * totalDistance / accel)
            If Double.IsNaN(accelOnlyTime) Then
                Return 0
            End If

            Return accelOnlyTime
        End If

        'get cruising time
        cruisingTime = Math.Abs((totalDistance - accelDistance) / topSpeed)

        'get total running time
        runningTime = cruisingTime + accelTime

        If Double.IsNaN(runningTime) Then
            Return 0
        End If

        Return runningTime

    End Function
#End Region

#Region "Deceleration Trajectory Calculations"

    ''' <summary>
    ''' Used when Slider is double positional
    ''' Calculates Running Time including the acceleration and deceleration ramps
    ''' </summary>
    ''' <param name="startPosition"></param>
    ''' <param name="targetPosition"></param>
    ''' <param name="speed"></param>
    ''' <param name="accel"></param>
    ''' <param name="decel"></param>
    ''' <returns>running time</returns>
    ''' <remarks></remarks>
    Public Shared Function CalculateTotalRunningTime(
                              startPosition As Double, targetPosition As Double, speed As Double,
                              accel As Double, Optional decel As Double = 0) As Double

        ' The accel ramp starts from rest and the decel ramp ends at rest. Example: distance 1000,
        ' speed 100 and accel = decel = 50 give 2 s and 100 each way, then (1000 - 200) / 100 = 8
        ' s cruising, 12 s total.
        Dim accelDistance, accelTime, cruisingTime, runningTime, decelDistance, decelTime As Double
        Dim topSpeed As Double

        'If top speed is zero return zero
        If Math.Abs(speed) < 0.00001 Then Return 0

        'If acceleration factor is 0 return 0
        If Math.Abs(accel) < 0.00001 Then Return 0

        'If decelerations difference then 0, then default decel parameter to accel value
        If Math.Abs(decel - 0.0) < 0.0001 Then
            decel = accel
        End If

        'Find Top Speed
        topSpeed = CalculateTopSpeed(startPosition, targetPosition, speed, accel, decel)

        Dim totalDistance As Double = Math.Abs(targetPosition - startPosition)

        'Find accel
        accelTime = CalculateRampTime(topSpeed, accel)

        'Find ramp distance
        accelDistance = Math.Abs(CalculateRampDistance(topSpeed, accel))

        'Find decel time
        decelTime = CalculateRampTime(0, decel, topSpeed)

        'Find decel distance
        decelDistance = Math.Abs(CalculateRampDistance(0, decel, topSpeed))

        'get cruising time
        cruisingTime = Math.Abs((totalDistance - accelDistance - decelDistance) / topSpeed)

        'get total running time
        runningTime = cruisingTime + accelTime + decelTime

        If Double.IsNaN(runningTime) Then
            Return 0
        End If

        Return runningTime

    End Function


    ''' <summary>
    ''' Used when deceleration is independent of acceleration.
    ''' Currently implemented for recipe generation
    ''' </summary>
    ''' <param name="startPosition"></param>
    ''' <param name="targetPosition"></param>
    ''' <param name="speed">Travel Speed</param>
    ''' <param name="accel"></param>
    ''' <param name="decel"></param>
    ''' <param name="initialAccelSpeed">
    ''' this would be VM from previous Move command only (inactive by default).
    ''' used for recipe generation only where decel is independent of accel</param>
    ''' <param name="finalDecelSpeed">
    ''' this would be a nonzero DS from next move command only (inactive by default)
    ''' used for recipe generation only where decel is independent of accel</param>
    ''' <returns>Top Speed</returns>
    ''' <remarks></remarks>
    Public Shared Function CalculateTopSpeed(
                           startPosition As Double, targetPosition As Double,
                           speed As Double, accel As Double, Optional decel As Double = 0,
                           Optional initialAccelSpeed As Double = 0,
                           Optional finalDecelSpeed As Double = 0,
                           Optional didRecurse As Boolean = False) As Double

        Dim topSpeed As Double

        'Zero speed of Acceleration indicates error or no move
        If Math.Abs(speed) < 0.00001 Then Return 0
        If Math.Abs(accel) < 0.00001 Then Return 0

        'If deceleration = 0 then default decel parameter to accel value
        If Math.Abs(decel - 0.0) < 0.0001 Then decel = accel

        Dim totalDistance As Double = Math.Abs(targetPosition - startPosition)

        'Find good top speed
        Dim accelRampDistance As Double = Math.Abs(CalculateRampDistance(speed, accel))
        Dim decelRampDistance As Double = Math.Abs(CalculateRampDistance(0, decel, speed))
        ' Ramps here are taken at full travel speed from and to rest. When together they need more
        ' than the distance, the profile becomes a triangle and the peak is lowered.
        If Doubles.IsGreaterThan(accelRampDistance + decelRampDistance, totalDistance, 0.001) Then

            'There is not enough distance to reach the travel speed.
            'Using high school algebra we can calculate an accel intersection that would provide 
            'the desired deceleration.
            'Dp is the distance travelled while decelerating from the intersection

            Dim Dp As Double

            ' Solves vi² + 2a(D - Dp) = vf² + 2d·Dp for the intersection of the two ramps.
            ' Example: D 100, accel = decel = 50 and vi = vf = 0 give Dp = 10000 / 200 = 50 and a
            ' peak of √5000 ≈ 70.7.
            Dp = (Math.Pow(initialAccelSpeed, 2.0) + (2 * accel * totalDistance) - Math.Pow(finalDecelSpeed, 2.0)) / ((2 * accel) + (2 * decel))

            'Make a Trapezoid into a Triangle
            'Convert Dp back to topSpeed
            topSpeed = Math.Sqrt(Math.Pow(finalDecelSpeed, 2.0) + (2.0 * decel * Dp))

            'recurse once more with new top speed before breaking out
            If didRecurse Then
                ' If the second pass still finds the ramps too long, it returns the peak it was
                ' given, so recursion is at most one level deep.
                topSpeed = speed
            Else
                ' The second pass checks the lowered peak. At 70.7 each ramp covers 50, summing to
                ' the full 100, so the peak comes back unchanged.
                topSpeed = CalculateTopSpeed(startPosition, targetPosition, topSpeed, accel,
                                             decel, initialAccelSpeed,
                                             finalDecelSpeed, True)
            End If

        Else
            'Unchanged Speed
            If Double.IsNaN(speed) Then
                Return 0
            Else
                topSpeed = speed
            End If
        End If
        Return topSpeed
    End Function

#End Region


#Region "Ramp Time Calculations"

    ''' <summary>
    ''' Calculate Ramp Time
    ''' </summary>
    ''' <param name="finalSpeed"></param>
    ''' <param name="accel"></param>
    ''' <param name="initialSpeed"></param>
    ''' <returns>Ramp Time</returns>
    ''' <remarks></remarks>
    Public Shared Function CalculateRampTime(
                           finalSpeed As Double, accel As Double,
                           Optional initialSpeed As Double = 0.00) As Double

        ' A near-zero acceleration yields 0 instead of an infinite time.
        If Math.Abs(0 - accel) <= 0.00001 Then
            Return 0
        End If

        ' Example: from 20 to 100 at accel 40 gives 2. The absolute value keeps deceleration
        ' ramps, where final is below initial, positive too.
        Dim rampTime As Double = (finalSpeed - initialSpeed) / accel

        If Double.IsNaN(rampTime) Then
            Return 0
        End If

        Return Math.Abs(rampTime)

    End Function

    ''' <summary>
    ''' Calculate Ramp Distance
    ''' </summary>
    ''' <param name="finalSpeed"></param>
    ''' <param name="accel"></param>
    ''' <param name="initialSpeed"></param>
    ''' <returns>Ramp Distance</returns>
    ''' <remarks></remarks>
    Public Shared Function CalculateRampDistance(
                           finalSpeed As Double, accel As Double,
                           Optional initialSpeed As Double = 0) As Double

        Dim rampTime As Double = CalculateRampTime(finalSpeed, accel, initialSpeed)

        ' Average of the two speeds times the ramp time: 0 to 100 at accel 50 takes 2 and covers
        ' 100. The sign follows the speeds, so callers take Math.Abs.
        Return (finalSpeed + initialSpeed) * rampTime / 2

    End Function

#End Region

#Region "Various Calculations"

    ''' <summary>
    ''' Calculates the Acceleration factor of a move command
    ''' </summary>
    ''' <param name="rampTime"></param>
    ''' <param name="targetSpeed"></param>
    ''' <returns>Acceleration factor</returns>
    ''' <remarks></remarks>
    Public Shared Function CalculateAcceleration(rampTime As Double, targetSpeed As Double) As Double
        If Doubles.IsZero(rampTime) Then
            Return 0.0
        End If
        ' Assumes the ramp starts from rest: 100 reached in 2 gives 50.
        Return (targetSpeed / rampTime)
    End Function


    ''' <summary>
    ''' Calculates Speed for a given Move Parameter when time is known
    ''' NOTE: While using this value to be sent as a move parameter, it MUST be 
    ''' rounded to nearest integer
    ''' </summary>
    ''' <returns>Calculated Speed Parameter</returns>
    ''' <remarks></remarks>
    Public Shared Function CalculateSpeedFromTimeValues(travelDistance As Double,
                                                        totalTime As Double,
                                                        accelRamp As Double,
                                                        decelRamp As Double) As Object

        ' Each linear ramp covers the distance of half its time at full speed. Example: 800 in 10
        ' with ramps of 2 and 2 gives runTime 8 and speed 100.
        Dim runTime As Double = totalTime - (0.5 * accelRamp) - (0.5 * decelRamp)

        If Doubles.IsZero(runTime) Then
            ' This branch returns a boxed Integer, the other a Double.
            Return 0
        Else
            Return (travelDistance / runTime)
        End If

    End Function

#End Region

End Class
