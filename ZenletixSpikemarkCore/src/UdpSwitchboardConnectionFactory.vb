''' <summary>
''' Create a UdpSwitchboardConnectionFactory to receive UDP (Ethernet) Switchboard signals
''' </summary>
Public Class UdpSwitchboardConnectionFactory
    Implements ISwitchboardConnectionFactory

    ''' <summary>
    ''' Create SwitchboardConnection
    ''' </summary>
    Public Function Create() As SwitchboardConnection _
        Implements ISwitchboardConnectionFactory.Create
        ' Every call returns a new connection, so no two callers share one.
        Return New UdpSwitchboardConnection
    End Function

End Class
