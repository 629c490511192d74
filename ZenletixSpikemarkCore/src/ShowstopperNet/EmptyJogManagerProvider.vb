' Supplies one EmptyJogManager, created with the provider, which ShowstopperNet falls back on when
' it is built without a provider.
Imports Zenletix.SpikemarkCore.Jogging

Namespace ShowstopperNet
Class EmptyJogManagerProvider
    Inherits BaseComponent
    Implements IJogManagerProvider

    Sub New()
    End Sub

    Private _JogManager As IJogManager = New EmptyJogManager()

    Public ReadOnly Property JogManager As IJogManager Implements IJogManagerProvider.JogManager
        Get
            Return _JogManager
        End Get
    End Property
End Class
End Namespace
