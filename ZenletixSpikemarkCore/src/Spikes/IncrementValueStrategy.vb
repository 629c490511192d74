Namespace Spikes
''' <summary>
''' Value is the starting value plus Offset, or Offset alone when there is no provider. Factor takes
''' no part in the result.
''' </summary>
Public Class IncrementValueStrategy
    Inherits CalculatedValueStrategy

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(startingValueProvider As IPositionValueProvider, motionParameterProvider As IMotionParameterProvider)
        MyBase.New(startingValueProvider, motionParameterProvider)

    End Sub

    ''' <summary>
    ''' Reads back Value and ignores writes, so setting Factor never triggers a recalculation here.
    ''' </summary>
    Public Overrides Property Factor As Double
        Get
            Return Value
        End Get
        Set(newValue As Double)
            'This strategy doesn't have a factor and shouldn't change value based on factor.
        End Set
    End Property

    Public Overrides Sub InvalidateValue()
        'If a starting value provider is present, the value is whatever it changes to plus the offset.
        If Me.StartingValueProvider IsNot Nothing Then
            _value = Me.StartingValueProvider.Value + Me.Offset
        Else
            _value = Me.Offset
        End If
        NotifyPropertyChanged("Value") 'Tell the client that the value has changed.
    End Sub

    ''' <summary>
    ''' The name that is recognized on import for this type of SpikeValueStrategy
    ''' </summary>
    Public Overrides ReadOnly Property StrategyName As String
        Get
            Return "increment"
        End Get
    End Property
End Class
End Namespace
