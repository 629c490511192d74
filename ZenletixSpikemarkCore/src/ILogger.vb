''' <summary>
''' Contract for sinks that accept log items one at a time.
''' </summary>
Public Interface ILogger
    Sub AddLogItem(fault As LogItem)
End Interface
