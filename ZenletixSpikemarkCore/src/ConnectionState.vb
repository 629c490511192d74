''' <summary>
''' State of a connection to a device (stagehand, console, show-control receiver). Connections
''' raise PropertyChanged("Status") when it changes. Disconnected is the default.
''' </summary>
Public Enum ConnectionState
    Disconnected
    Connecting
    Connected
    Disconnecting
    Reconnecting
    PartialConnected
    PartiallyConnected
    [Error]
    Errors
End Enum
