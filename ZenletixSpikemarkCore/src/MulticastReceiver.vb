' Listens for UDP multicast datagrams and raises each one as an ASCII string through
' MessageReceived. InitializeSocket must run first: it binds the socket to the local address and
' multicast port, then joins the group on that interface. ReceiveBroadcastMessages posts one
' asynchronous receive, and ReceiveCallback re-posts it after each message, so a single call keeps
' receiving until an error occurs. EndConnection closes the shared socket; the pending receive
' then fails in its callback, which ends the loop.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports ZENLETIX.Logging

''' <summary>
''' Receives Multicast messages.
''' </summary>
Public Class MulticastReceiver
    Inherits BaseComponent

    Public Event MessageReceived(ByVal msg As String)

    Dim _mcastPort As Integer
    Dim _mcastAddress As String

    Dim _socket As Socket
    Dim _localAddress As String

    Sub New()
        ' Delegates to the main constructor with fixed defaults for the local address, port and
        ' group.
        Me.New("192.168.10.245", 5007, "224.1.1.1")
    End Sub

    Sub New(ByVal localAddress As String, Optional ByVal mcastPort As Integer = 5007, Optional ByVal mcastAddress As String = "224.1.1.1")
        _localAddress = localAddress
        _mcastPort = mcastPort
        _mcastAddress = mcastAddress
    End Sub

    ''' <summary>
    ''' The setter only stores and notifies; the socket reads this value only in InitializeSocket,
    ''' so a change takes effect after that method runs again.
    ''' </summary>
    Property LocalAddress As String
        Get
            Return _localAddress
        End Get
        Set(value As String)
            _localAddress = value
            Me.NotifyPropertyChanged("LocalAddress")
        End Set
    End Property

    ''' <summary>
    ''' Binds to the multicast port on the local address, then joins the group on that same
    ''' interface. Any parse or socket failure is only logged, so the socket may be missing or
    ''' closed when receiving starts.
    ''' </summary>
    Sub InitializeSocket()
        Try
            Dim mcastInetAddr As IPAddress = IPAddress.Parse(_mcastAddress)
            Dim localInetAddr As IPAddress = IPAddress.Parse(_localAddress)

            _socket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            _socket.Bind(New IPEndPoint(localInetAddr, _mcastPort))

            Dim optionValue As New MulticastOption(mcastInetAddr, localInetAddr)
            _socket.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.AddMembership, optionValue)

        Catch ex As Exception
            If _socket IsNot Nothing Then
                _socket.Close()
            End If
            ActivityLog.LogError(Me, "Initialization error")
            ActivityLog.LogException(ex)
        End Try
    End Sub

    Sub EndConnection()
        Try
            ' If InitializeSocket never created a socket, _socket is Nothing and the
            ' NullReferenceException is swallowed, so the method does nothing.
            _socket.Close()
            ActivityLog.LogInfo(Me, "Stopping Connection")
        Catch ex As System.NullReferenceException
        End Try
    End Sub

    Sub ReceiveBroadcastMessages()
        Dim senderEndPoint As EndPoint = New IPEndPoint(IPAddress.Any, 0)

        Try
            ' Each receive gets its own state object, so a buffer is never reused while a callback
            ' may still be reading it.
            Dim stateObject As New MulticastConnectionStateObject

            _socket.BeginReceiveFrom(
                stateObject.buffer,
                0,
                MulticastConnectionStateObject.BUFFER_SIZE,
                SocketFlags.None,
                senderEndPoint,
                New AsyncCallback(AddressOf ReceiveCallback),
                stateObject
            )
        Catch ex As Exception
            ActivityLog.LogError(Me, "Receive error")
            ActivityLog.LogException(ex)
        End Try
    End Sub

    Private Sub ReceiveCallback(ByVal ar As IAsyncResult)
        Dim continueMulticasting As Boolean = True

        Try
            Dim stateObject As MulticastConnectionStateObject = CType(ar.AsyncState, MulticastConnectionStateObject)
            Dim senderEndPoint As EndPoint = New IPEndPoint(IPAddress.Any, 0)

            ' EndReceiveFrom returns the datagram length, and only that many bytes are decoded, so
            ' leftover buffer contents are never included.
            Dim bytes As Integer = _socket.EndReceiveFrom(ar, senderEndPoint)
            ' The event is raised on the thread that runs the callback, and the next receive is
            ' not posted until every handler returns.
            RaiseEvent MessageReceived(System.Text.Encoding.ASCII.GetString(stateObject.buffer, 0, bytes))
        Catch ex As Exception
            ' Any failure, including a socket closed by EndConnection, stops the loop instead of
            ' re-posting a receive.
            continueMulticasting = False
            ActivityLog.LogError(Me, "Callback error")
            ActivityLog.LogException(ex)
        End Try

        If continueMulticasting = True Then
            ReceiveBroadcastMessages()
        End If
    End Sub

#Region "Methods of Base Component"
    Public Overrides Function ToString() As String
        Return String.Format("Multicast on {0}", _localAddress)
    End Function
#End Region
End Class

Public Class MulticastConnectionStateObject
    Public Const BUFFER_SIZE As Integer = 1024
    ''' <summary>
    ''' VB array bounds are inclusive, so this holds BUFFER_SIZE + 1 bytes; receives request at most
    ''' BUFFER_SIZE of them.
    ''' </summary>
    Public buffer(BUFFER_SIZE) As Byte

End Class
