' Stands in for NModbus.IModbusTransport of the NModbus library (only the members the callers use).
Namespace NModbus
    ''' <summary>
    ''' The channel a master sends its frames over.
    ''' </summary>
    Public Interface IModbusTransport

        ''' <summary>
        ''' Milliseconds to wait for a reply before an IOException.
        ''' </summary>
        Property ReadTimeout As Integer

        ''' <summary>
        ''' Milliseconds to wait for a send before an IOException.
        ''' </summary>
        Property WriteTimeout As Integer

    End Interface
End Namespace
