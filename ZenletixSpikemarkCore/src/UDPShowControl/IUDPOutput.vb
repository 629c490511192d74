' Holds the output pattern string for a UDP output.
Namespace UDPShowControl
    Public Interface IUDPOutput

        Property OutputPattern() As String

    End Interface
End Namespace
