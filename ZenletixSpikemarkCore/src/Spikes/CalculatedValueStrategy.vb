Namespace Spikes

''' <summary>
''' Base class for value strategies that are calculated relative to a value provider
''' </summary>
''' <remarks>
''' This base class implements some common code for strategies that are based on a previous 
''' value. It exists to reduce duplication of code.
''' </remarks>
Public MustInherit Class CalculatedValueStrategy
    Inherits SpikeValueStrategy
#Region "public methods and properties."

    ''' <summary>
    ''' Constructs the strategy based on no startingValueProvider and no factor.
    ''' </summary>
    ''' <remarks>
    ''' To be used externally, when the property values will need to be set subsequently.
    ''' </remarks>
    Public Sub New()
        ' Both providers stay Nothing. The setters then see no change and skip InvalidateValue, so
        ' Value stays 0 until a property is set.
        Me.New(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Construct based on a provided value provider.
    ''' </summary>
    ''' <param name="startingValueProvider">SpikeValue from which this value is calculated</param>
    ''' <remarks>
    ''' To be used externally when the value provider is known
    ''' </remarks>
    Public Sub New(startingValueProvider As IPositionValueProvider, motionParameterProvider As IMotionParameterProvider)
        MyBase.New()
        ' The starting provider is set first, so the first recalculation runs without motion
        ' parameters and runs again once they are assigned.
        Me.StartingValueProvider = startingValueProvider
        Me.MotionParameterProvider = motionParameterProvider
    End Sub

    ''' <summary>
    ''' Sets the value for this strategy, as this can be calculated.
    ''' </summary>
    Public Overrides Property Value As Double
        Get
            Return _value
        End Get
        Set(newValue As Double)

        End Set
    End Property
#End Region

#Region "shared protected methods"

    ''' <summary>
    ''' Prepares a value by accounting for the distance it takes a machine to stop after being sent
    ''' a command to do so
    ''' </summary>
    ''' <param name="modifier">A positive or negative value that indicates that this alteration should make the result greater (for positive) or less than the spikeValue.</param>
    ''' <remarks> 
    ''' For Forward-looking strategies (eg. nearestForwardMultiple) this will typically be positive 
    ''' while for reverse looking strategies this should be negative.</remarks>
    Protected Sub MakeRoomToStop(modifier As Double)

        ' No adjustment without motion parameters, or when the current speed is within 0.001 of
        ' zero.
        If Me.MotionParameterProvider IsNot Nothing AndAlso Me.MotionParameterProvider.MotionParameters IsNot Nothing AndAlso
           Not Doubles.AreEqual(MotionParameterProvider.CurrentSpeed, 0.0, 0.001) Then

            ' Distance needed to decelerate from Speed to 0 at Deceleration.
            Dim rampDistance As Double = TrajectoryCalculation.CalculateRampDistance(0, MotionParameterProvider.MotionParameters.Deceleration,
                                                                                     MotionParameterProvider.MotionParameters.Speed)
            'calculate the distance between the current
            'spike value and the value we just calculated, and if it is 0 or negative, then don't change anything.
            Dim distance As Double = Math.Abs(Me.Value - Me.StartingValueProvider.Value)
            ' Extends only when the ramp exceeds the travel by more than the tolerance.
            If Not Doubles.IsLessThanOrEqualTo(rampDistance, distance, Me.StartingValueProvider.Tolerance) AndAlso
                Not Doubles.AreEqual(rampDistance, distance, Me.StartingValueProvider.Tolerance) Then

                'If we need to go further than that distance, then we need to go further by
                'the number of factors that the distance is from
                'the current value. (in Abs terms)
                Dim deficitCount As Double = Math.Ceiling(Math.Abs((rampDistance - distance) / modifier))
                'now we add that number of factors to our calculated value.

                Me._value += deficitCount * modifier

            End If
        End If
    End Sub

#End Region
End Class


End Namespace
