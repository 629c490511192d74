' Stands in, at run time only, for System.Windows.Media.SolidColorBrush of WPF's PresentationCore,
' which Mono does not have. Nothing compiles against this assembly.
Namespace System.Windows.Media
    ''' <summary>
    ''' The brush BrushConverter gives for a colour string. The callers only check that the string
    ''' converts, so it keeps its colour and shows nothing.
    ''' </summary>
    Public NotInheritable Class SolidColorBrush

        ''' <summary>
        ''' The colour as ARGB, alpha in the high byte.
        ''' </summary>
        Private ReadOnly _color As UInteger

        Friend Sub New(color As UInteger)
            _color = color
        End Sub

    End Class
End Namespace
