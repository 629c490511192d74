''' <summary>
''' Host window only. Playback behaviour lives in the embedded PlaybacksControl.
''' </summary>
Public Class PlaybacksWindow

#Region "Constructors"

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

#End Region

End Class
