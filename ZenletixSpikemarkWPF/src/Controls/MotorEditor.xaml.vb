Namespace Controls
Partial Public Class MotorEditor
    ''' <summary>
    ''' cntStagehand shows the property panel of the MotorEditorViewModel set as DataContext.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class
End Namespace
