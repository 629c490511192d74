Imports System.Net
Imports System.Net.Sockets
Imports Zenletix.SpikemarkCore.InputTriggers
Imports ZENLETIX.Logging

Namespace OpenSoundControl
    ''' <summary>
    ''' Listens for UDP datagrams on Port and raises OSCMessageReceived once per datagram. Only one
    ''' receive is outstanding at a time, and a new one is started only after the previous message
    ''' has been handled.
    ''' </summary>
    Public Class ReceiveConnection
        Inherits BaseComponent
        Implements IInputTriggerConnection

        Public Event OSCMessageReceived(ByVal msgBytes As Byte(), ByVal senderIp As String) Implements IInputTriggerConnection.OSCMessageReceived
        Public Event PortInUse() Implements IInputTriggerConnection.PortInUse

        Private _socket As UdpClient
        Private _port As Int32
        Private _isConnected As Boolean

        ''' <summary>
        ''' The socket is not bound here. Nothing is received until Connect is called.
        ''' </summary>
        Sub New(Optional ByVal port As Int32 = 53001)
            _port = port
            Me.IsConnected = False
        End Sub

        Public Property Port As Int32 Implements IInputTriggerConnection.Port
            Get
                Return _port
            End Get
            Set(value As Int32)
                If value <> _port Then
                    _port = value
                    NotifyPropertyChanged("Port")

                    ' When the port changes while listening, the old socket is closed before a new
                    ' one is bound to the new port.
                    If Me.IsConnected Then
                        Me.Disconnect()
                        Me.Connect()
                    End If
                End If
            End Set
        End Property

        Public Property IsConnected As Boolean Implements IInputTriggerConnection.IsConnected
            Get
                Return _isConnected
            End Get
            Set(value As Boolean)
                If value <> _isConnected Then
                    _isConnected = value
                    NotifyPropertyChanged("IsConnected")
                End If
            End Set
        End Property

        Public Sub Connect() Implements IInputTriggerConnection.Connect
            Try
                ' IPAddress.Any receives on every local interface.
                Dim endpoint = New IPEndPoint(IPAddress.Any, Me.Port)
                Me.Disconnect()
                Me._socket = New UdpClient
                ' This has to be set before Bind, because the socket rejects changes to it once
                ' bound.
                Me._socket.ExclusiveAddressUse = False
                Me._socket.EnableBroadcast = True
                Me._socket.Client.Bind(endpoint)
            Catch ex As Exception
                ' If the bind fails, IsConnected stays False and listeners get PortInUse instead
                ' of an exception.
                If Me._socket IsNot Nothing Then Me._socket.Close()
                ActivityLog.LogException(ex)
                RaiseEvent PortInUse()
                Exit Sub
            End Try

            Try
                Me._socket.BeginReceive(New AsyncCallback(AddressOf ReceiveCallback), Nothing)
                ' IsConnected becomes True only after the first receive has started. If
                ' BeginReceive throws, it stays False.
                Me.IsConnected = True
            Catch ex As ArgumentNullException
                ' This should not happen because we're providing the callback
            Catch ex As Net.Sockets.SocketException
                ' Usually will occur if you execute this twice or when there is a port in use
            Catch ex As ObjectDisposedException
            Catch ex As ArgumentOutOfRangeException
                ' Should not happen as port number is validated
            End Try
        End Sub

        ''' <summary>
        ''' Closing the socket makes the pending EndReceive throw ObjectDisposedException, which
        ''' ReceiveCallback swallows, so the receive loop stops.
        ''' </summary>
        Public Sub Disconnect() Implements IInputTriggerConnection.Disconnect
            If Me._socket IsNot Nothing Then
                Try
                    Me._socket.Close()
                    Me._socket.Dispose()

                    Me.IsConnected = False
                Catch ex As Net.Sockets.SocketException
                    ActivityLog.LogException(ex)
                End Try
            End If
        End Sub


        ''' <summary>
        ''' Runs on a thread-pool thread, not the UI thread.
        ''' </summary>
        Private Sub ReceiveCallback(ByVal asyncResult As IAsyncResult)
            Dim senderEndpoint As New Net.IPEndPoint(System.Net.IPAddress.Any, Me.Port)
            Try
                ' EndReceive overwrites senderEndpoint with the sender's actual address.
                Dim message = Me._socket.EndReceive(asyncResult, senderEndpoint)
                ' Every exception path below except a socket error ends the loop, because the next
                ' receive is otherwise started only in MessageReceived.
                MessageReceived(message, senderEndpoint.Address.ToString())
            Catch ex As ArgumentNullException
                ' Should not happen as we're providing the callback...
            Catch ex As ArgumentException
                ' Should not happen as the endpoint is provided
            Catch ex As System.Net.Sockets.SocketException
                ' Will happen if you disconnect while receiving
                RestartReceive()
            Catch ex As ObjectDisposedException
                ' Will get thrown in the case where we disconnect
            Catch ex As InvalidOperationException
                ' Will happen in the case the port is already in use.
            Catch ex As Exception
                ' Log all other exceptions for investigation
                ActivityLog.LogException(ex)
            End Try
        End Sub


        Private Sub MessageReceived(ByVal message As Byte(), ByVal senderIp As String)
            ' Handlers run on the receive thread, and the next datagram is not read until they
            ' return. An exception from a handler is logged and the re-arm below still runs.
            Try
                RaiseEvent OSCMessageReceived(message, senderIp)
            Catch ex As Exception
                ActivityLog.LogException(ex)
            End Try

            Me._socket.BeginReceive(New AsyncCallback(AddressOf ReceiveCallback), Nothing)
        End Sub

        Private Sub RestartReceive()
            Try
                Me._socket.BeginReceive(New AsyncCallback(AddressOf ReceiveCallback), Nothing)
            Catch ex As ObjectDisposedException
            Catch ex As Net.Sockets.SocketException
                ActivityLog.LogException(ex)
            End Try
        End Sub
    End Class
End Namespace
