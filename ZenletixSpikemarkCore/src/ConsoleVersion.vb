''' <summary>
''' The console hardware generations ConsoleManager has default settings for.
''' </summary>
Public Enum ConsoleVersion
    CDSConsole
End Enum
