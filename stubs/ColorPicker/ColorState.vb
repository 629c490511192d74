' Plain stand-in for the ColorPicker control library (not available here): just enough for the WPF
' part to compile; it holds no colour and shows no picker.
Namespace ColorPicker.Models
    ''' <summary>
    ''' The state of a colour picker, which the colour dialog's view model keeps.
    ''' </summary>
    Public Class ColorState

    End Class
End Namespace
