Namespace Spikes
''' <summary>
''' Chooses a target above the starting value on the grid Factor × n + Offset.
''' </summary>
Public Class NearestForwardMultipleValueStrategy
    Inherits CalculatedValueStrategy

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(startingValueProvider As IPositionValueProvider, motionParameterProvider As IMotionParameterProvider)
        MyBase.New(startingValueProvider, motionParameterProvider)

    End Sub

    ''' <summary>
    ''' Calculates a value corresponding to the nearest multiple of the factor plus the offset that is greater in value than the starting value if one is presented, and otherwise
    ''' simply the factor plus the offset.
    ''' </summary>
    ''' <remarks>
    ''' Doesn't respond to Value changes.
    ''' </remarks>
    Public Overrides Sub InvalidateValue()
        'If there is no starting value, then the next multiple is simply the factor away from the offset.
        If Me.StartingValueProvider Is Nothing OrElse Doubles.AreEqual(0, Me.Factor) Then
            ' With no provider, or with Factor 0 (which would divide by zero), Value is Factor +
            ' Offset and no stopping room is added.
            _value = Me.Factor + Me.Offset
            NotifyPropertyChanged("Value")
            Return
        End If

        'Determine between which two multiples the starting value lies.
        Dim quotient As Double = Me.StartingValueProvider.Value / Me.Factor
        ' Example with Factor 360, Offset 0 and start 400: the quotient is 1.11, so the higher
        ' candidate is 720 and the lower is 360.
        Dim higherMultiple As Double = System.Math.Ceiling(quotient) 'Nearest multiple higher than the starting value
        Dim lowerMultiple As Double = System.Math.Floor(quotient) 'Nearest multiple lower than the starting value.

        Dim higherValue As Double = higherMultiple * Me.Factor + Me.Offset 'Set the corresponding result for the higher candidate.
        'If there is a starting value and that value falls exactly on a multiple, set the candidate to the next incremented multiple
        If Doubles.AreEqual(higherValue, Me.StartingValueProvider.Value, Me.StartingValueProvider.Tolerance) Then
            ' A candidate that sits on the starting value within tolerance is pushed one Factor
            ' forward, so the target is never the current position.
            higherValue += Me.Factor
        Else
            higherValue = higherValue
        End If

        'Same for the lower candidate.
        Dim lowerValue As Double = lowerMultiple * Me.Factor + Me.Offset
        'Set the corresponding result for the lower candidate, which by logic should always be lower than the starting value.
        If Doubles.AreEqual(lowerValue, Me.StartingValueProvider.Value, Me.StartingValueProvider.Tolerance) Then
            lowerValue += Me.Factor
        Else
            lowerValue = lowerValue
        End If

        'If the lower value is less than the starting value or equal to it, then the upper value  is the lesser of the two candidates(and still greater than the starting value)
        If lowerValue < Me.StartingValueProvider.Value _
            OrElse (Doubles.AreEqual(lowerValue, Me.StartingValueProvider.Value, Me.StartingValueProvider.Tolerance)) Then
            _value = higherValue
        ElseIf System.Math.Abs(Me.StartingValueProvider.Value - lowerValue) < System.Math.Abs(Me.StartingValueProvider.Value - higherValue) Then
            'Otherwise, choose the lower less than the starting value and greater than the starting value closest to it.
            _value = lowerValue
        Else
            'Otherwise choose the higher.
            _value = higherValue
        End If
        ' May push the target further forward by whole Factors when the ramp does not fit.
        Me.MakeRoomToStop(Factor) 'Handle making enough room for the motor to come to a stop at the calculated distance.
        NotifyPropertyChanged("Value") 'Tell the client that the value has changed.
    End Sub

    ''' <summary>
    ''' The name that is recognized on import for this type of SpikeValueStrategy
    ''' </summary>
    Public Overrides ReadOnly Property StrategyName As String
        Get
            Return "nearestForwardMultiple"
        End Get
    End Property
End Class
End Namespace
