Imports Zenletix.SpikemarkWPF.ViewModels

Namespace Controls.SpikemarkActionToolbox
''' <summary>
''' This control holds only ToolIconRec. ActionControlToolbox sets its DataContext and icon fill.
''' </summary>
Public Class ActionToolControl

    Public Sub New()

        ' This call is required by the InitializeComponent method.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class
End Namespace
