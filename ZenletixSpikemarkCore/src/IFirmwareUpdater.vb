''' <summary>
''' Runs a firmware update and returns its outcome as an integer.
''' </summary>
Public Interface IFirmwareUpdater

    Function Update() As Integer

End Interface
