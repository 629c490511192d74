Imports Zenletix.SpikemarkWPF.ViewModels.Visuals

''' <summary>
''' Represents outlines of scenery.
''' </summary>
Public Interface IOutline
    Inherits IRenderable, IMaterialTarget


    Sub Freeze()
    Sub Unfreeze()
    ''' <summary>
    ''' Visibility is switched by a pair of calls rather than a Boolean, unlike the setters on
    ''' ISceneryVisual.
    ''' </summary>
    Sub ShowOutline()
    Sub HideOutline()

End Interface
