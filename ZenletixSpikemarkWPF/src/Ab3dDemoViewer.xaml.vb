Partial Public Class Ab3dDemoViewer
    ''' <summary>
    ''' InitializeComponent builds the window and the hosted StageModelControlAb3d from the
    ''' XAML.
    ''' </summary>
    Sub New()

        InitializeComponent()

        ' Insert code required on object creation below this point.
    End Sub
End Class
