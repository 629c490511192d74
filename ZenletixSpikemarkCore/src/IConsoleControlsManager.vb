''' <summary>
''' The purpose of this interface is to provide the view model for a console control
''' with the data and tools to do their job.
''' </summary>
Public Interface IConsoleControlsManager
    Inherits IShowstopperNodeStatusProvider

    ''' <summary>
    ''' HardwareConnectionLost has no arguments, unlike HandleConnectionLost, which receives the
    ''' ConnectionWatchdog and the lost IConnection.
    ''' </summary>
    Event HardwareConnectionLost()
    Property ConnectionProvider As ConnectionProviderBase
    Property ConnectionStatus As ConnectionState
    Property AutoConnect As Boolean
    Property ComponentId As Integer
    Property HardwareVersion As String

    Event DeadmanChange(isDown As Boolean)
    Event OnNextCueDown()
    Event OnPrevCueDown()
    Event OnJogSpeedChange(jogSpeed As Integer)
    Event OnJogStatusChange(isJogDown As Boolean)


    Sub Handshake()
    Sub JogCalibration()
    Sub ConnectToHardware()
    Sub DisconnectFromHardware()
    ''' <summary>
    ''' HandleMessage has the same sender and string shape as IConnection.ResponseReceived.
    ''' </summary>
    Sub HandleMessage(sender As Object, msg As String)
    Sub HandleConnectionLost(sender As ConnectionWatchdog, conn As IConnection)
End Interface
