Imports Zenletix.SpikemarkWPF.ViewModels.Visuals

''' <summary>
''' Material editor of a wagon: an image file for each of its six faces.
''' </summary>
Public Class WagonSceneryFaceControl

    Public Sub New(wagonMaterialVM As WagonMaterialVM)
        InitializeComponent()
        DataContext = wagonMaterialVM
    End Sub

End Class
