Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports ZENLETIX.Logging

''' <summary>
''' Switchboard link over UDP: each group message goes as one datagram to the motor's stagehand
''' (its connection address) on SWITCHBOARD_PORT, and the replies that come back to this link's
''' port are matched to the motor by the sender's address.
''' </summary>
Public Class UdpSwitchboardConnection
    Inherits SwitchboardConnection

    ''' <summary>
    ''' The UDP port the stagehands take group messages on.
    ''' </summary>
    Public Const SWITCHBOARD_PORT As Integer = 1111

    Private ReadOnly _client As New UdpClient(0)
    Private _motors As New List(Of Motor)
    Private _isClosed As Boolean

    Public Overrides Sub SetMotors(motors As List(Of Motor))
        _motors = New List(Of Motor)(motors)
    End Sub

    ''' <summary>
    ''' Sends on the caller's thread. A message that cannot be sent is logged and dropped; the
    ''' motor's watchdog notices the missing reply.
    ''' </summary>
    Public Overrides Sub SendGroupMessage(groupMessage As String, motor As Motor)
        If _isClosed Then Return
        Try
            ' Terminated like the commands on a motor's own connection.
            Dim bytes As Byte() = Encoding.ASCII.GetBytes(groupMessage & vbCr)
            _client.Send(bytes, bytes.Length, motor.Connection.Address, SWITCHBOARD_PORT)
            OnMessageSent(motor)
        Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is ArgumentException
            ActivityLog.LogWarn(Me, $"Could not send group message to {motor}: {ex.Message}")
        End Try
    End Sub

    Public Overrides Sub SendGroupMessageAsync(groupMessage As String, motor As Motor)
        Task.Run(Sub() SendGroupMessage(groupMessage, motor))
    End Sub

    ''' <summary>
    ''' Receives on a thread-pool thread until Close. A reply loses its trailing ';' and line end;
    ''' one from an address no motor has is ignored.
    ''' </summary>
    Public Overrides Sub ListenAsync()
        Task.Run(AddressOf Listen)
    End Sub

    Private Sub Listen()
        Dim remote As New IPEndPoint(IPAddress.Any, 0)
        While Not _isClosed
            Dim bytes As Byte()
            Try
                bytes = _client.Receive(remote)
            Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
                If _isClosed Then Return
                ' A stagehand that is not listening makes the next receive report it; keep going.
                Continue While
            End Try
            Dim sender As String = remote.Address.ToString()
            Dim motor As Motor = _motors.FirstOrDefault(Function(m) m.Connection.Address = sender)
            If motor IsNot Nothing Then
                OnMotorResponseReceived(motor, Encoding.ASCII.GetString(bytes).TrimEnd(vbCr(0), vbLf(0), ";"c))
            End If
        End While
    End Sub

    Public Overrides Sub Close()
        _isClosed = True
        _client.Close()
    End Sub
End Class
