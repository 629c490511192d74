' Keeps a TCP link to the configured address on fixed port 1112 and answers each message the
' remote end sends. ConnectAsync reads one byte at a time into a text buffer until it sees the
' delimiter byte, which is the same semicolon appended to replies. It passes the collected text to
' the caller's handler and writes the handler's answer back. Status moves from Connecting to
' Connected and back to Disconnected, raising a change notification each time. Disconnect only
' clears the flag the read loop checks.
Imports Zenletix.SpikemarkCore.ShowstopperNet
Imports Zenletix.Logging
Imports System.IO
Imports System.Net.Sockets

Namespace ShowstopperNet
Public Class ShowstopperNetConnection
    Inherits PersistableComponent
    Implements IServerConnection

    Private Const SHOWSTOPPER_PORT As Integer = 1112
    Private Const DELIMITER As Integer = 59

    Private _address As String = "192.168.10.254"
    Private _status As ConnectionState = ConnectionState.Disconnected

    Private _processMessageFlag As Boolean = False

    Public Property Address As String Implements IServerConnection.Address
        Get
            Return _address
        End Get
        Set(value As String)

            ' IPAddress.Parse throws on a malformed address before the field is assigned, so an
            ' invalid value is never stored or announced.
            If _address <> value Then
                ' Parse IP adress, else throws exception
                Net.IPAddress.Parse(value)
                Me._address = value

                NotifyPropertyChanged(NameOf(Address))
                IsDirty = True
            End If
        End Set
    End Property

    Public Property Status As ConnectionState Implements IServerConnection.Status
        Get
            Return _status
        End Get
        Private Set(value As ConnectionState)
            If Me._status <> value Then
                Me._status = value
                NotifyPropertyChanged(NameOf(Status))
            End If
        End Set
    End Property

    Public ReadOnly Property Port As Integer Implements IServerConnection.Port
        Get
            Return SHOWSTOPPER_PORT
        End Get
    End Property

    Public Sub Disconnect() Implements IServerConnection.Disconnect
        'Signal to ConnectAsync() no more messages to process
        _processMessageFlag = False
    End Sub

    Public Async Sub ConnectAsync(ByVal requestHandler As IServerConnection.RequestHandlerDelegate) Implements IServerConnection.ConnectAsync
        Try
            Dim responseBuffer As New System.Text.StringBuilder
            ' A one-byte buffer makes each read return at most one byte, so the delimiter can be
            ' tested byte by byte.
            Dim buffer(0) As Byte

            Using tcpClient As New TcpClient
                Dim connectTask = tcpClient.ConnectAsync(Net.IPAddress.Parse(Address), Port)
                ' Status is set after the connect task starts, so listeners see Connecting while
                ' the connect is still pending.
                Me.Status = ConnectionState.Connecting
                Await connectTask
                Me.Status = ConnectionState.Connected
                ' The flag is set only after the connect succeeds, so a Disconnect call made while
                ' still connecting is overwritten here.
                _processMessageFlag = True

                Using networkStream As NetworkStream = tcpClient.GetStream
                    ' The flag is checked only between reads, so Disconnect takes effect after the
                    ' next byte arrives or the stream closes.
                    Do While _processMessageFlag
                        Dim bytesRead = Await networkStream.ReadAsync(buffer, 0, 1)

                        ' A read of zero bytes means the remote side closed the stream.
                        If bytesRead <= 0 Then
                            Exit Do
                        End If

                        ' If the bytes "6,1" arrive followed by the delimiter, the handler gets
                        ' "6,1", and a return of "X" is sent back as "X;".
                        If buffer(0) = DELIMITER Then
                            'Response complete - call handler
                            Dim reply = Text.Encoding.ASCII.GetBytes(requestHandler(responseBuffer.ToString()) & ";")
                            ' The buffer is emptied before the reply is sent, so the next message
                            ' starts fresh.
                            responseBuffer.Clear()

                            'Send reply
                            Await networkStream.WriteAsync(reply, 0, reply.Length)
                        Else 'Delimiter not yet reached - store byte and look for next packet
                            ' Chr turns each byte into one character.
                            responseBuffer.Append(Chr(buffer(0)))
                        End If
                    Loop
                End Using
            End Using
        Catch ex As SocketException
            ' Occurs typically when server does not exist
            ActivityLog.LogInfo(Me, "Socket exception")
            ActivityLog.LogException(ex)
        Catch ex As ArgumentNullException
            ActivityLog.LogException(ex, ToString())
        Catch ex As IOException
            ActivityLog.LogInfo(Me, "IO exception")
            ActivityLog.LogException(ex)
        Catch ex As ObjectDisposedException
            ActivityLog.LogException(ex, ToString())
        End Try

        ' This point is reached after a normal loop exit or any of the caught exceptions, so later
        ' ConnectAsync calls start from a clean state.
        _processMessageFlag = False
        Me.Status = ConnectionState.Disconnected
    End Sub

End Class
End Namespace
