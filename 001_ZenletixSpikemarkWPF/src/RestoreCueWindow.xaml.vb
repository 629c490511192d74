Imports Zenletix.SpikemarkWPF.ViewModels
Public Class RestoreCueWindow
    Sub New(vm As RestoreCueControlVM)

        ' This call is required by the designer.
        InitializeComponent()

        ' Bindings in the window resolve against this view model; it must be set after
        ' InitializeComponent so the named elements already exist.
        DataContext = vm
        ' Add any initialization after the InitializeComponent() call.

    End Sub
End Class
