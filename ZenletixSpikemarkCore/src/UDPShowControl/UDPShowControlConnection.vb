' Sends show-control messages over UDP through a producer/consumer queue. Callers enqueue strings,
' encoded as ASCII, or raw bytes. StartSendingMessages opens a UdpClient on Port, tries to join
' RemoteAddress as a multicast group, and starts two threads: one drains the queue and sends each
' message to RemoteAddress and Port, the other reads replies from the same socket.
' StopSendingMessages cancels the pump's token and closes the socket, which also ends the receive
' loop. Messages are accepted only while a socket exists, and OutputRate tracks messages per
' second from the gap between consecutive sends.
Imports System.ComponentModel
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Imports ZENLETIX.Logging

Imports Zenletix.SpikemarkCore.ShowControlOutput

Namespace UDPShowControl
Public Class UDPShowControlConnection
    Inherits BaseComponent
    Implements IShowControlConnection

    ''' <summary>
    ''' Callers add to this queue and the pump thread takes from it. The ConcurrentQueue backing
    ''' makes messages leave in the order they were added. The queue is not cleared on stop, so
    ''' items still queued then are sent after the next start.
    ''' </summary>
    Private _queue As BlockingCollection(Of Byte())
    ''' <summary>
    ''' This source is replaced on every start, and each pump captures its own, so cancelling stops
    ''' only the pump of that run.
    ''' </summary>
    Private _cancelPumpMessages As CancellationTokenSource
    ''' <summary>
    ''' Holds the Environment.TickCount of the previous send, in milliseconds. It starts at 0, so
    ''' the first send measures against the raw tick count and gives a rate near zero.
    ''' </summary>
    Private _lastOutputSentTick As Integer
    Public Property Logger As ILogger Implements IShowControlConnection.Logger
    Sub New(ip As String, port As Integer)
        ' IPAddress.Parse throws on text that is not an address, so a bad ip makes construction
        ' fail.
        _remoteAddress = IPAddress.Parse(ip)
        _port = port
        _queue = New BlockingCollection(Of Byte())(New ConcurrentQueue(Of Byte()))
    End Sub


    Dim _remoteAddress As IPAddress
    Public Property RemoteAddress As IPAddress Implements IShowControlConnection.RemoteAddress
        Get
            Return _remoteAddress
        End Get
        Set(value As IPAddress)
            ' Equals compares the address values rather than the references, so assigning an equal
            ' address raises no notifications. CanSend is notified too because it depends on this
            ' value.
            If _remoteAddress Is Nothing OrElse Not _remoteAddress.Equals(value) Then
                _remoteAddress = value
                NotifyPropertyChanged("RemoteAddress")
                NotifyPropertyChanged("CanSend")
            End If
        End Set
    End Property

    Dim _port As Int32
    Public Property Port As Int32 Implements IShowControlConnection.Port
        Get
            Return _port
        End Get
        Set(value As Int32)
            If value <> _port Then
                _port = value
                NotifyPropertyChanged("Port")
                NotifyPropertyChanged("CanSend")
            End If
        End Set
    End Property

    Public ReadOnly Property CanSend As Boolean Implements IShowControlConnection.CanSend
        Get
            ' With no address, or with Port at zero or below, the pump still takes messages off
            ' the queue but does not send them.
            Return RemoteAddress IsNot Nothing AndAlso Port > 0
        End Get
    End Property

    Public ReadOnly Property IsSending As Boolean Implements IShowControlConnection.IsSending
        Get
            Try
                Return _socket IsNot Nothing
            Catch ex As ObjectDisposedException
                Return False
            End Try
        End Get
    End Property

    Dim _socket As UdpClient
    Public ReadOnly Property Socket As Socket Implements IShowControlConnection.Socket
        Get
            Try
                ' When no client exists, reading Client throws, and the catch returns Nothing
                ' instead.
                Return _socket.Client
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Dim _outputRate As Int32
    Public Property OutputRate As Int32
        Get
            Return _outputRate
        End Get
        Set(value As Int32)
            If value <> _outputRate Then
                _outputRate = value
                NotifyPropertyChanged("OutputRate")
            End If
        End Set
    End Property

    Public Sub AddOutputMessageToQueue(message As String) Implements IShowControlConnection.AddOutputMessageToQueue
        ' Messages added before a start or after a stop are dropped rather than queued.
        If _socket IsNot Nothing Then
            Dim bytes As Byte() = Encoding.ASCII.GetBytes(message)
            _queue.Add(bytes)
        End If
    End Sub

    Public Sub AddBytesToQueue(message As Byte()) Implements IShowControlConnection.AddBytesToQueue
        If _socket IsNot Nothing Then
            _queue.Add(message)
        End If
    End Sub

    Public Sub StartSendingMessages() Implements IShowControlConnection.StartSendingMessages
        If Not IsSending Then
            Try
                ' The socket binds locally to the same number as the remote Port, so it both sends
                ' from and listens on that port.
                _socket = New UdpClient(Port)
                Try
                    ' JoinMulticastGroup throws for a non-multicast address; the warning is logged
                    ' and plain unicast sending continues.
                    _socket.JoinMulticastGroup(RemoteAddress)
                Catch ex As Exception
                    ActivityLog.LogWarn(Me, "Not a multicast address")
                End Try
                _cancelPumpMessages = New CancellationTokenSource
                Dim pumpThread As New Thread(AddressOf PumpMessagesOut)
                pumpThread.Start()

                Dim listenThread As New Thread(AddressOf ListenForServerResponse)
                listenThread.Start()
                NotifyPropertyChanged("CanSend")
                NotifyPropertyChanged("IsSending")
            Catch ex As SocketException
                ' If binding fails, for example because the port is already in use, no threads
                ' start and IsSending stays false.
                ActivityLog.LogError(Me, "Failed to start UDP")
                ActivityLog.LogException(ex)
            End Try
        End If
    End Sub

    Public Sub StopSendingMessages() Implements IShowControlConnection.StopSendingMessages
        If _socket IsNot Nothing Then
            Try
                ' Cancelling before the close lets the pump see the cancellation and skip its own
                ' call back into StopSendingMessages.
                _cancelPumpMessages.Cancel()
                _socket.Close()
                _socket = Nothing
            Finally
                NotifyPropertyChanged("CanSend")
                NotifyPropertyChanged("IsSending")
            End Try
        End If
    End Sub

    Private Sub PumpMessagesOut()
        Dim cancelSource As CancellationTokenSource = _cancelPumpMessages
        While True
            Try
                ' Take blocks until a message arrives or the token is cancelled. Cancellation
                ' throws OperationCanceledException, which ends the loop.
                Dim message As Byte() = _queue.Take(cancelSource.Token)
                ' This local copy keeps the send on the socket that was checked, because
                ' StopSendingMessages can set _socket to Nothing on another thread.
                Dim socket As UdpClient = _socket
                If CanSend AndAlso socket IsNot Nothing Then
                    socket.Send(message, message.Length, RemoteAddress.ToString, Port)
                    Dim nowTick As Int32 = Environment.TickCount
                    ' Sends at ticks 10000 and 10040 give an elapsed time of 40 and an OutputRate
                    ' of CInt(1000.0 / 40) = 25. Two sends in the same tick give an elapsed time
                    ' of 0 and leave the rate unchanged.
                    Dim elapsed As Int32 = nowTick - _lastOutputSentTick
                    _lastOutputSentTick = nowTick
                    If elapsed > 0 Then OutputRate = CInt(1000.0 / elapsed)
                End If
            Catch ex As IO.IOException
                Exit While
            Catch ex As SocketException
                Exit While
            Catch ex As ObjectDisposedException
                Exit While
            Catch ex As OperationCanceledException
                Exit While
            End Try
        End While
        ' However the loop ended, the rate is reset and the connection is torn down.
        ' The teardown is skipped when a stop has already cancelled this pump.
        OutputRate = 0
        If Not cancelSource.IsCancellationRequested Then StopSendingMessages()
    End Sub

    Private Sub ListenForServerResponse()
        ' Receive overwrites this endpoint with the sender of each datagram it reads.
        Dim sender As New IPEndPoint(IPAddress.Any, Port)
        While True
            Try
                ' Receive blocks until a datagram arrives. Closing or clearing the socket makes it
                ' throw, and the catch ends the thread.
                Dim data As Byte() = _socket.Receive(sender)

                Dim stringData As String = Encoding.ASCII.GetString(data)

            Catch ex As Exception
                Exit While
            End Try
        End While

    End Sub

    ''' <summary>
    ''' The message is recorded only when a Logger has been assigned; otherwise it is dropped.
    ''' </summary>
    Private Sub Log(message As String, severity As TraceEventType)
        If Logger IsNot Nothing Then
            Logger.AddLogItem(New LogItem(Me, message, severity))
        End If
    End Sub

End Class
End Namespace
