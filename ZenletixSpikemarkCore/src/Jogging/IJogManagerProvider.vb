' Exposes a jog manager and, through INotifyPropertyChanged, can announce when that property
' changes.
Imports System.ComponentModel

Namespace Jogging
    Public Interface IJogManagerProvider
        Inherits INotifyPropertyChanged

        ReadOnly Property JogManager() As IJogManager

    End Interface
End Namespace
