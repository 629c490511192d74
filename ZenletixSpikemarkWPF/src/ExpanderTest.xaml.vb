Partial Public Class ExpanderTest

    ''' <summary>
    ''' Only the empty layout is initialized, and the window has no logic of its own.
    ''' </summary>
    Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
End Class
