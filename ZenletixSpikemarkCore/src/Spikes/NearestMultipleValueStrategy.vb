Namespace Spikes

''' <summary>
''' Chooses the grid point closest to the starting value in either direction; no stopping room is
''' added.
''' </summary>
Public Class NearestMultipleValueStrategy
    Inherits CalculatedValueStrategy

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(startingValueProvider As IPositionValueProvider, motionParameterProvider As IMotionParameterProvider)
        MyBase.New(startingValueProvider, motionParameterProvider)

    End Sub

    ''' <summary>
    ''' Calculates a value corresponding to the multiple of the factor plus the offset that is nearest to the starting value if one is presented, and otherwise
    ''' simply the factor plus the offset.
    ''' </summary>
    ''' <remarks>
    ''' Doesn't respond to Value changes.
    ''' </remarks>
    Public Overrides Sub InvalidateValue()
        'If there is no starting value, then the next multiple is simply the factor away from the offset.
        If Me.StartingValueProvider Is Nothing OrElse Doubles.AreEqual(0, Me.Factor) Then
            ' With no provider, or with Factor 0, Value is Factor + Offset.
            _value = Me.Factor + Me.Offset
            NotifyPropertyChanged("Value")
            Return
        End If

        'Determine between which two multiples the starting value lies.
        Dim quotient As Double = Me.StartingValueProvider.Value / Me.Factor
        Dim lowerMultiple As Double = Math.Floor(quotient) 'Nearest multiple lower  than the starting value.

        Dim lowerMultipleToOffset As Double = lowerMultiple * Me.Factor + Me.Offset 'Set the corresponding result for the lower candidate.
        ' One Factor below lowerMultipleToOffset. This candidate covers an Offset that lifts the
        ' floor candidate above the start.
        Dim higherMultipleToOffset As Double = (lowerMultiple - 1) * Me.Factor + Me.Offset
        Dim higherValue As Double = Math.Ceiling(quotient) * Me.Factor + Me.Offset 'Set the corresponding result for the higher candidate.

        Dim valueDistanceToLowerMultiple As Double = Me.StartingValueProvider.Value - lowerMultipleToOffset
        Dim valueDistanceToLowerOne As Double = Me.StartingValueProvider.Value - higherMultipleToOffset
        Dim valueDistanceToHigherMultiple As Double = Me.StartingValueProvider.Value - higherValue 'Set the corresponding result for the higher candidate.

        ' Example with Factor 360, Offset 300 and start 400: the candidates are 660, 300 and 1020,
        ' at distances 260, 100 and 620, so 300 is chosen.
        If Math.Abs(valueDistanceToLowerOne) < Math.Abs(valueDistanceToLowerMultiple) AndAlso
            Math.Abs(valueDistanceToLowerOne) < Math.Abs(valueDistanceToHigherMultiple) Then
            _value = higherMultipleToOffset
        ElseIf Math.Abs(valueDistanceToLowerMultiple) < Math.Abs(valueDistanceToHigherMultiple) Then
            _value = lowerMultipleToOffset
        Else
            ' Ties go to the higher candidate.
            _value = higherValue
        End If
        NotifyPropertyChanged("Value") 'Tell the client that the value has changed.
    End Sub

    ''' <summary>
    ''' The name that is recognized on import for this type of SpikeValueStrategy
    ''' </summary>
    Public Overrides ReadOnly Property StrategyName As String
        Get
            Return "nearestMultiple"
        End Get
    End Property
End Class
End Namespace
