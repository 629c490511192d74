Option Strict On
Option Explicit On
Option Infer Off


Imports Zenletix.SpikemarkCore

''' <summary>
''' Interaction logic for CueControlWindow.xaml
''' </summary>
Partial Public Class CueControlWindow

    Public Sub New(cueCommands As Commands.CueCommands.CueCommands)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        CueController.Content = New Controls.CueControllerControl(cueCommands)
        ' The controller binds to the show singleton, not to the commands it was given.
        CueController.DataContext = SpikemarkCore.Show.Instance

    End Sub

End Class
