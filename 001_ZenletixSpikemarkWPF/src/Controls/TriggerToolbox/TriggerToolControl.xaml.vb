Imports Zenletix.SpikemarkWPF.ViewModels

Namespace Controls.TriggerToolbox
''' <summary>
''' This control holds only ToolIconRec. TriggerToolboxControl sets its DataContext and icon fill.
''' </summary>
Public Class TriggerToolControl
    Public Sub New()

        ' This call is required by the InitializeComponent method.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class
End Namespace
