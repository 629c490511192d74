' Loads a Spike, given providers for its position value and tolerance and for motion parameters.
Namespace Persistence
    Public Interface ISpikeDataMapper
        Inherits IDataMapper

        Function Load(e As XElement,
                      positionProvider As Spikes.IPositionValueProvider,
                      motionParameterProvider As IMotionParameterProvider) As Spikes.Spike

    End Interface
End Namespace
