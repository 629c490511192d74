' Plain stand-in for the NBug crash-reporting library (not available here): just enough for the WPF
' part to compile; it writes, stores and sends no crash report.
Namespace NBug.Enums
    ''' <summary>
    ''' Whether a crash dialog is shown.
    ''' </summary>
    Public Enum UIMode
        None
    End Enum
End Namespace
