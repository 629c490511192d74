Namespace Spikes
''' <summary>
''' Mirror of the forward strategy: chooses a target below the starting value.
''' </summary>
Public Class NearestReverseMultipleValueStrategy
    Inherits CalculatedValueStrategy

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(startingValueProvider As IPositionValueProvider, motionParameterProvider As IMotionParameterProvider)
        MyBase.New(startingValueProvider, motionParameterProvider)

    End Sub

    ''' <summary>
    ''' Calculates a value corresponding to the nearest multiple of the factor plus the offset that is less in value than the starting value if one is presented, and otherwise
    ''' simply the factor plus the offset.
    ''' </summary>
    ''' <remarks>
    ''' Doesn't respond to Value changes.
    ''' </remarks>
    Public Overrides Sub InvalidateValue()
        'If there is no starting value, then the next multiple is simply the factor away from the offset.
        If Me.StartingValueProvider Is Nothing OrElse Doubles.AreEqual(0, Me.Factor) Then
            ' With no provider, or with Factor 0, Value is Factor + Offset and no stopping room is
            ' added.
            _value = Me.Factor + Me.Offset
            NotifyPropertyChanged("Value")
            Return
        End If

        'Determine between which two multiples the starting value lies.
        Dim quotient As Double = Me.StartingValueProvider.Value / Me.Factor
        ' Example with Factor 360, Offset 0 and start 400: higherMultiple is 1, giving 360, and
        ' lowerMultiple is 0, giving 0.
        Dim higherMultiple As Double = System.Math.Floor(quotient) 'Nearest multiple not above the starting value
        Dim lowerMultiple As Double = System.Math.Floor(quotient) - 1 'The multiple below that one.

        Dim higherValue As Double = higherMultiple * Me.Factor + Me.Offset 'Set the corresponding result for the higher candidate.
        'If there is a starting value and that value falls exactly on a multiple(>= value because Double precision changes things), set the candidate to the next multiple
        If Doubles.AreEqual(higherValue, Me.StartingValueProvider.Value, Me.StartingValueProvider.Tolerance) Then
            ' A candidate on the starting value within tolerance moves one Factor back.
            higherValue -= Me.Factor
        Else
            higherValue = higherValue
        End If

        'Same for the lower candidate.
        Dim lowerValue As Double = lowerMultiple * Me.Factor + Me.Offset
        'Set the corresponding result for the lower candidate, which by logic should always be lower than the starting value.
        If Doubles.AreEqual(lowerValue, Me.StartingValueProvider.Value, Me.StartingValueProvider.Tolerance) Then
            lowerValue -= Me.Factor
        Else
            lowerValue = lowerValue
        End If

        'If the higher value is greater than the starting value or equal to it, then the lower value is chosen (and still less than the starting value)
        If higherValue > Me.StartingValueProvider.Value OrElse Doubles.AreEqual(higherValue, Me.StartingValueProvider.Value, Me.StartingValueProvider.Tolerance) Then
            _value = lowerValue
        ElseIf System.Math.Abs(Me.StartingValueProvider.Value - lowerValue) < System.Math.Abs(Me.StartingValueProvider.Value - higherValue) Then
            'Otherwise, choose the lower less than the starting value and greater than the starting value closest to it.
            _value = lowerValue
        Else
            'Otherwise choose the higher.
            _value = higherValue
        End If
        ' The negative modifier pushes the target further down when the ramp does not fit.
        Me.MakeRoomToStop(Factor * -1) 'Handle making enough room for the motor to come to a stop at the calculated distance.
        NotifyPropertyChanged("Value") 'Tell the client that the value has changed.
    End Sub
    ''' <summary>
    ''' The name that is recognized on import for this type of SpikeValueStrategy
    ''' </summary>
    Public Overrides ReadOnly Property StrategyName As String
        Get
            Return "nearestReverseMultiple"
        End Get
    End Property
End Class
End Namespace
