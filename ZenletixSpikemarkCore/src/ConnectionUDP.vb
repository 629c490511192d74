' Sends text requests as ASCII UDP datagrams to a configurable address and port through one
' UdpClient. It reports itself as connected from construction on and as never busy. The Address
' and Port setters go through SetIP and SetPort, which log the change, raise PropertyChanged and
' set IsDirty. IssueRequest reads both values at send time, so a change applies from the next
' request on.
Option Strict On

Imports Zenletix.SpikemarkCore.Connections
Imports ZENLETIX.Logging
Imports System.Net

Public Class ConnectionUDP : Inherits PersistableComponent : Implements IConnection

    ''' <summary>
    ''' Port 1111 is used until SetPort stores another value.
    ''' </summary>
    Private _port As UShort = 1111
    Private _address As String
    Public Event ResponseReceived As IConnection.ResponseReceivedEventHandler Implements IConnection.ResponseReceived
    Public Event ConnectionSynchronized As IConnection.ConnectionSynchronizedEventHandler Implements IConnection.ConnectionSynchronized

    ''' <summary>
    ''' The default ip is the IPv4 limited broadcast address. It is assigned through Address, so
    ''' SetIP validates it, logs it and sets IsDirty during construction.
    ''' </summary>
    Public Sub New(Optional ByVal ip As String = "255.255.255.255")
        Me.Status = ConnectionState.Connected
        Me.Address = ip
    End Sub

    Public Property Status As ConnectionState Implements IConnection.Status

    Public Property IsAutoReconnect As Boolean Implements IConnection.IsAutoReconnect
        Get
            Return Me._IsAutoReconnect
        End Get
        Set(value As Boolean)
            Me._IsAutoReconnect = value
        End Set
    End Property
    Private _IsAutoReconnect As Boolean

    Public Sub SetAutoReconnect(autoReconnect As Boolean) Implements IConnection.SetAutoReconnect
        'must implemented, but not important here....
    End Sub

#Disable Warning BC42301 ' XML comment block must be immediately preceded by a valid language element
    '''<summary>
    ''' Port number to be configured
    ''' </summary>
#Enable Warning BC42301 ' XML comment block must be immediately preceded by a valid language element
    ''' <summary>
    ''' The property is typed Object while the field is UShort. The getter returns the boxed UShort,
    ''' and the setter converts with CType, so a value such as 70000 raises an OverflowException
    ''' before SetPort runs.
    ''' </summary>
    Public Property Port As Object
        Get
            Return _port
        End Get
        <Auth.Aspects.AuthorizationAspect(PermissionName:="Port Number")>
        Set(value As Object)
            Call SetPort(CType(value, UShort))
        End Set
    End Property

    Public Sub SetPort(prt As UShort)
        ' Setting the current port again does nothing: no log, no notification, and IsDirty is
        ' left unchanged.
        If prt <> _port Then
            ActivityLog.LogInfo(Me, $"Changing port from {_port} to {prt}")
            _port = prt
            NotifyPropertyChanged("Port")
            IsDirty = True
        End If
    End Sub

#Disable Warning BC42301 ' XML comment block must be immediately preceded by a valid language element
    '''<summary>
    ''' IP to be configured
    ''' </summary>
#Enable Warning BC42301 ' XML comment block must be immediately preceded by a valid language element
    Public Property Address() As String Implements IConnection.Address
        Get
            Return _address
        End Get
        <Auth.Aspects.AuthorizationAspect(PermissionName:="IP Address")>
        Set(ByVal value As String)
            Call SetIP(value)
        End Set
    End Property

    Public Sub SetIP(ip As String) Implements IConnection.SetIP
        ' Parse is used only to validate, throwing on a bad format; its result is dropped and the
        ' string is stored as given. Unlike SetPort, an unchanged address is still logged and
        ' still sets IsDirty.
        System.Net.IPAddress.Parse(ip)  'will throw an exception invalid format
        ActivityLog.LogInfo(Me, $"Changing ip address from {_address} to {ip}")
        _address = ip
        NotifyPropertyChanged("Address")
        IsDirty = True
    End Sub

    Public Sub Disconnect() Implements IConnection.Disconnect

    End Sub

    Public Sub Connect() Implements IConnection.Connect

    End Sub

    Public Sub IssueRequest(request As String) Implements IConnection.IssueRequest
        Try
            ' ASCII gives one byte per character and turns any character outside 0-127 into '?',
            ' so "ON" is sent as two bytes.
            Dim sendBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(request)
            _socket.Send(sendBytes, sendBytes.Length, Me.Address, CInt(Me.Port))
        Catch e As Exception
            ActivityLog.LogWarn(Me, "Error sending UDP message")
        End Try
    End Sub
    Public Sub IssueRequestNow(request As String) Implements IConnection.IssueRequestNow
        ' The immediate variant sends exactly as IssueRequest does.
        Me.IssueRequest(request)
    End Sub

    Public Sub IssueBytesRequest(request() As Byte) Implements IConnection.IssueBytesRequest
        Throw New NotImplementedException()
    End Sub

    Public Sub CopyFrom(connection As IConnection) Implements IConnection.CopyFrom
        Throw New NotImplementedException()
    End Sub

    Public Function IsBusy() As Boolean Implements IConnection.IsBusy
        ' Always False, since IssueRequest sends each request synchronously.
        Return False
    End Function

    ''' <summary>
    ''' The client is created without a bound destination; Send with a host name and port picks the
    ''' destination on each call.
    ''' </summary>
    Public _socket As System.Net.Sockets.UdpClient = New System.Net.Sockets.UdpClient()

    Public Property IsSynchronized As Boolean

    Public Sub InitiateMultiConnectionSync() Implements IConnection.InitiateMultiConnectionSync
    End Sub

    Public Sub EndMultiConnectionSync() Implements IConnection.EndMultiConnectionSync
    End Sub

    Public Sub SetSyncDelegate(getMsg As ConnectionSynchronizedMessageGetter) Implements IConnection.SetSyncDelegate
    End Sub
End Class
