Namespace UDPShowControl
    ''' <summary>
    ''' Output patterns for Watchout's setInput command: the input name in double quotes, the value
    ''' and, optionally, the transition time in milliseconds, ended by a newline. The outputs replace
    ''' {name}, {position}, {transition} and {nl}.
    ''' </summary>
    Public Class WatchoutValues
        Public Const OUTPUT_STRING_PATTERN As String = "setInput ""{name}"" {position}{nl}"
        Public Const OUTPUT_STRING_WITH_TRANSITION_PATTERN As String = "setInput ""{name}"" {position} {transition}{nl}"
    End Class
End Namespace
