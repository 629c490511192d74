' Declares a view model class whose only member is an empty constructor.
Imports Zenletix.SpikemarkCore
Imports System.Windows.Threading

Namespace ViewModels
    Public Class CueJogControlViewModel

        Sub New()

        End Sub

    End Class
End Namespace
