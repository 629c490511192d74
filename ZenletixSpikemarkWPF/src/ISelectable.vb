' A 3D object that can be selected or unselected, tied to an Ab3d event source, and that reports
' changes through SelectionChanged.
Imports System.Windows.Media.Media3D
Imports Ab3d.DirectX
Imports Ab3d.DirectX.Utilities
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports Zenletix.SpikemarkWPF.ViewModels.Visuals

Public Interface ISelectable

    Property EventSource As BaseEventSource3D
    Property IsSelected As Boolean

    Event SelectionChanged As EventHandler(Of SelectionEventArgs)

    Sub SelectVisual()
    Sub UnselectVisual()

    Sub InitializeSelectable()

End Interface
