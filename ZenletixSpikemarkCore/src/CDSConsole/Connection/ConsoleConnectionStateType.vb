Imports Zenletix.SpikemarkCore.Collections

Namespace CDSConsole.Connection
    ''' <summary>
    ''' Values are explicit, so they stay stable as stored or sent numbers even if members are
    ''' reordered.
    ''' </summary>
    Public Enum ConsoleConnectionStateType
        ''' <summary>
        ''' There is no connection and the system is not currently attempting a connection.
        ''' </summary>
        Disconnected = 0

        ''' <summary>
        ''' The system is currently in the process of requesting a connection with the console.
        ''' </summary>
        Connecting = 1

        ''' <summary>
        ''' A connection has been established.
        ''' </summary>
        Connected = 2

        ''' <summary>
        ''' The system was connected and is currently in the process of disconnecting.
        ''' </summary>
        Disconnecting = 3
    End Enum
End Namespace
