' UDP connection that sends ASCII text and receives replies on one UdpClient bound to a local
' port. IssueRequest and ListenForRequest return nothing. Callers read each outcome from UDPResult
' and UDPError, and failures put fixed code strings into UDPResult. RebindSocket replaces the
' socket on the stored Port, and SendConnectionInfoPacket sends once from a temporary client of
' its own.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports ZENLETIX.Logging

Public Class SendReceiveUDPConnection
    Inherits ConnectionUDP

#Region "Properties"
    Public Property UDPError As Boolean
    Public Property UDPResult As String
        Get
            Return _retrunData
        End Get
        Set(value As String)
            ' Unchanged values exit early, so two failed receives in a row raise only one
            ' UDPResult notification.
            If value = _retrunData Then Exit Property
            _retrunData = value
            NotifyPropertyChanged("UDPResult")
        End Set
    End Property
    Public ReadOnly Property UDPSocket As UdpClient
        Get
            Return _socket
        End Get
    End Property

    Private _retrunData As String
#End Region


    ''' <summary>
    ''' The base is always built on the broadcast address. The ip argument only takes effect as
    ''' Address, after the socket has been replaced.
    ''' </summary>
    Public Sub New(Optional ip As String = "255.255.255.255", Optional myport As Integer = 1120)
        'SHOULD be able to pass in the IP here
        MyBase.New("255.255.255.255")
        _socket.EnableBroadcast = True
        _socket.ExclusiveAddressUse = False

        ' The base's socket is closed and replaced with one bound to myport, so datagrams sent to
        ' that port can be received.
        _socket.Close()
        _socket = New UdpClient(myport)
        _socket.EnableBroadcast = True
        ' The status is set to Connected without any exchange, since UDP has no connection to set
        ' up.
        Me.Status = ConnectionState.Connected
        Me.Address = ip
        Me.Port = myport
        _retrunData = ""
        UDPError = False
    End Sub

    Public Sub IssueRequest(request As String, Optional ip As String = Nothing, Optional sendPort As Integer = 1120)
        Try
            Dim msg() As Byte
            msg = Text.Encoding.ASCII.GetBytes(request)
            ' Sends to ip, or to the stored Address when no ip is given, on sendPort.
            _socket.Send(msg, msg.Length, If(ip, MyBase.Address), sendPort)
            UDPError = False
        Catch ex As Exception
            ' After a failed send this fixed string stays in UDPResult until the next successful
            ' receive changes it.
            UDPResult = "00,00,1"
            UDPError = True
        End Try
    End Sub

    Public Sub ListenForRequest()
        Try
            Dim remoteEP As IPEndPoint = New IPEndPoint(IPAddress.Any, 0)
            ' Receive blocks until a datagram arrives. remoteEP is filled with the sender's
            ' address, but only the payload is kept.
            Dim retData() As Byte = _socket.Receive(remoteEP)
            UDPResult = Encoding.ASCII.GetString(retData)
            UDPError = False
        Catch ex As Exception
            Console.WriteLine($"!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!! {Me.Address}:{Me.Port} -- {ex.Message}")
            UDPResult = "32,00,1"
            UDPError = True
        End Try
    End Sub

    Public Sub RebindSocket()
        _socket.Close()
        ' The old socket is closed first so the port can be bound again. A Port changed since
        ' construction takes effect here.
        _socket = New UdpClient(Convert.ToInt32(Me.Port))
        _socket.EnableBroadcast = True
    End Sub

    ''' <summary>
    ''' No return type is declared, so the function returns Object: the local port as a string on
    ''' success, or the Integer 0 after any failure.
    ''' </summary>
    Public Shared Function SendConnectionInfoPacket(ip As String, port As Integer, msg As String)
        Dim socket As New UdpClient()

        Try
            Dim sendBytes() As Byte = Encoding.ASCII.GetBytes(msg)
            socket.Send(sendBytes, sendBytes.Length, ip, port)
            ' The unbound client gets its local port at the first Send, so LocalEndPoint is read
            ' only after sending.
            Dim myPort = CType(socket.Client.LocalEndPoint, IPEndPoint).Port.ToString()
            socket.Close()
            socket.Dispose()
            Return myPort
        Catch
        End Try
        socket.Close()
        socket.Dispose()
        Return 0
    End Function
End Class
