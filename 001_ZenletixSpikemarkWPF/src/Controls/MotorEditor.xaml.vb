Namespace Controls
Partial Public Class MotorEditor
    ''' <summary>
    ''' Shell only. cntStagehand stays empty unless something assigns its content.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class
End Namespace
