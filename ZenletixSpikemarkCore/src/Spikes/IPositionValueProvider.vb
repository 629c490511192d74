' Supplies a position value and its tolerance, as passed to ISpikeDataMapper.
Imports Zenletix.SpikemarkCore.Persistence

Namespace Spikes
    Public Interface IPositionValueProvider

#Region "Properties"

        Property Value() As Double
        Property Tolerance() As Double

#End Region

    End Interface
End Namespace
