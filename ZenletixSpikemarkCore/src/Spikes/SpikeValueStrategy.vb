Namespace Spikes

''' <summary>
''' Strategy for determining a spike value as needed from thie <see cref="SpikeValueStrategy.StartingValueProvider"/>
''' </summary> 
''' <remarks>
''' This is a base class for a set of strategies that calculate a spike's value given different rules. This base class provides access to properties that
''' are common to all of the strategies, and manages notifications to changes in those properties. It leaves the calculation of the value to derived classes.
''' It is important to track the point where the starting position provider no longer uses the spike once the value is no longer needed. This is to allow
''' other stategies to no longer depend on this updated spike. <seealso cref="PositionSpike.Dispose()"></seealso>
''' </remarks>
Public MustInherit Class SpikeValueStrategy
    Inherits PersistableComponent

#Region "internal fields"
    Protected _startingValueProvider As IPositionValueProvider
    Protected _motionParmaterProvider As IMotionParameterProvider
    ''' <summary>
    ''' Default cycle of 360 when Factor is never set.
    ''' </summary>
    Protected _factor As Double = 360.0D
    Protected _offset As Double
    Protected _value As Double
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Default Constructor.
    ''' </summary>
    Protected Sub New()
    End Sub
#End Region

#Region "public properties"


    ''' <summary>
    ''' Name of this strategy, as serialized.
    ''' </summary>
    ''' <value>This is to be overridden in derived classes.</value>
    ''' <returns>The name that this strategy will be serialized as.</returns>
    Public MustOverride ReadOnly Property StrategyName As String

    ''' <summary>
    ''' Source of the starting value used to calculate this one. 
    ''' </summary>
    Public Overridable Property StartingValueProvider As IPositionValueProvider
        Get
            Return _startingValueProvider
        End Get
        Set(newValue As IPositionValueProvider)
            ' Each setter recalculates only on a real change. Doubles are compared with
            ' Doubles.AreEqual, so changes within its tolerance are ignored.
            If newValue IsNot _startingValueProvider Then
                _startingValueProvider = newValue
                NotifyPropertyChanged("StartingValueProvider")
                ' Runs InvalidateValue even during derived constructors, so overrides must cope
                ' with Nothing providers.
                InvalidateValue()
            End If
        End Set
    End Property

    Public Overridable Property MotionParameterProvider As IMotionParameterProvider
        Get
            Return _motionParmaterProvider
        End Get
        Set(newValue As IMotionParameterProvider)
            If newValue IsNot _motionParmaterProvider Then
                _motionParmaterProvider = newValue
                NotifyPropertyChanged("MotionParameterProvider")
                InvalidateValue()
            End If
        End Set
    End Property


    ''' <summary>
    ''' Puts together the cycle value with starting value to produce this value.
    ''' </summary>
    Public Overridable Property Factor As Double
        Get
            Return _factor
        End Get
        Set(newValue As Double)
            If Not Doubles.AreEqual(newValue, _factor) Then
                _factor = newValue
                NotifyPropertyChanged("Factor")
                InvalidateValue()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Adjusts the calculated value of this spike.
    ''' </summary>
    Public Overridable Property Offset As Double
        Get
            Return _offset
        End Get
        Set(newValue As Double)
            If Not Doubles.AreEqual(newValue, _offset) Then
                _offset = newValue
                NotifyPropertyChanged("Offset")
                InvalidateValue()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Current calculated value of the spike.
    ''' </summary>
    Public Overridable Property Value As Double
        Get
            Return _value
        End Get
        Set(newValue As Double)
            ' This base setter stores the value directly without recalculating;
            ' CalculatedValueStrategy overrides it to ignore writes.
            If Not Doubles.AreEqual(newValue, _value) Then
                _value = newValue
                NotifyPropertyChanged("Value")
            End If
        End Set
    End Property

#End Region
#Region "public methods"


    ''' <summary>
    ''' Recalculate the value as necessary based on changes in this or other objects.
    ''' </summary>
    Public MustOverride Sub InvalidateValue()

#End Region

End Class

End Namespace
