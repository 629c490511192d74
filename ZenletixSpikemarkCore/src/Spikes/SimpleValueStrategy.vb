' Keeps one stored Value that stands in for both factor and offset. Assigning Value also raises
' change notices for Factor and Offset, and writes to those two are dropped.
Namespace Spikes
Public Class SimpleValueStrategy
    Inherits ZENLETIX.SpikemarkCore.Spikes.SpikeValueStrategy

    Public Sub New()

    End Sub
    Public Overrides Property Value As Double
        Get
            Return MyBase.Value
        End Get
        Set(value As Double)
            MyBase.Value = value
            ' Factor and Offset both read Value, so their listeners must be told here.
            NotifyPropertyChanged("Factor")
            NotifyPropertyChanged("Offset")

        End Set
    End Property
    ''' <summary>
    ''' Reading gives Value, and the setter discards its input.
    ''' </summary>
    Public Overrides Property Factor As Double
        Get
            Return Value
        End Get
        Set(value As Double)
           
        End Set
    End Property
    Public Overrides Property Offset As Double
        Get
            Return Value
        End Get
        Set(value As Double)
           
        End Set
    End Property
    Public Overrides ReadOnly Property StrategyName As String
        Get
            Return "simple"
        End Get
    End Property

    Overrides Sub InvalidateValue()
    End Sub
End Class
End Namespace
