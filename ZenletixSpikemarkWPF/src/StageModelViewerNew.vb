''' <summary>
''' Pop-out window showing one stage view, a StageModelControlActual made by
''' StageVisualManager.CreateStageControl.
''' </summary>
Public Class StageModelViewerNew
    Inherits Window

    Public Sub New()
        Title = "Stage Model Viewer"
        Width = 800
        Height = 450
    End Sub

    Public Property CurrentView As StageModelControlActual
        Get
            Return TryCast(Content, StageModelControlActual)
        End Get
        Set(value As StageModelControlActual)
            Content = value
        End Set
    End Property

End Class
