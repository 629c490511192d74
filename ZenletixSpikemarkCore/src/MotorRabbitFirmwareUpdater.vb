Imports System.IO
Imports System.Threading

''' <summary>
''' A firmware updater for motor(Rabbit)
''' </summary>
Public Class MotorRabbitFirmwareUpdater
    Implements IFirmwareUpdater

    ''' <summary>
    ''' motor
    ''' </summary>
    Private ReadOnly _motor As Motor

    ''' <summary>
    ''' firmware path
    ''' </summary>
    Private ReadOnly _firmwarePath As String

    ''' <summary>
    ''' Initializes a new instance of the updater
    ''' </summary>
    ''' <param name="motor">the motor</param>
    ''' <param name="firmwarePath">firmware path</param>
    Sub New(motor As Motor, firmwarePath As String)
        _motor = motor
        _firmwarePath = firmwarePath
    End Sub

    Public Function Update() As Integer Implements IFirmwareUpdater.Update
        'stops connection
        Dim wasConnected As Boolean =
                _motor.Connection.Status = ConnectionState.Connected _
                Or _motor.Connection.Status = ConnectionState.Connecting
        _motor.Connection.Disconnect()

        ' The firmware path is quoted so spaces in it survive. The address is passed as it is.
        Dim arguments = String.Format("/IP={0} /ROM=""{1}""", _motor.Connection.Address, _firmwarePath)

        ' The tool must sit in the application base directory. WaitForExit has no timeout, so this
        ' call blocks until the tool ends.
        Dim result As Integer = -1
        Using proc As System.Diagnostics.Process = System.Diagnostics.Process.Start(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UDPDownload.exe"), arguments)
            proc.WaitForExit()
            If proc.HasExited Then
                result = proc.ExitCode
            End If
        End Using
        If wasConnected Then
            'wait for the motor to restart
            System.Threading.Thread.Sleep(8000)
            _motor.Connection.Connect()
        End If
        Return result

    End Function


End Class
