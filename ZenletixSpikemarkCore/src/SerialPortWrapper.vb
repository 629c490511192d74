' Wraps a System.IO.Ports.SerialPort behind ISerialPort so callers can open and close a port, set
' timeouts, newline and DTR, read and write lines, and hear about incoming data. While no port is
' open, every property getter returns a default (0, "", False) and every setter does nothing, so
' settings made before Open are not kept. Open closes any earlier port, checks the name against
' the machine's port names, opens through My.Computer.Ports and forwards the port's DataReceived
' as this class's parameterless DataReceived event. Close, and Dispose through it, detach that
' handler, close and dispose the port and set it back to Nothing, so Open can be called again.
Imports System.Threading
Imports ZENLETIX.Logging

Public Class SerialPortWrapper
    Implements ISerialPort, IDisposable
    Private disposedValue As Boolean = False
    ''' <summary>
    ''' Nothing until Open succeeds and again after Close; each member's Nothing check depends on
    ''' this.
    ''' </summary>
    Private Property _port As IO.Ports.SerialPort
    Public Property ReadTimeout As Integer Implements ISerialPort.ReadTimeout
        Get
            Return If(_port Is Nothing, 0, _port.ReadTimeout)
        End Get
        Set(value As Integer)
            If _port IsNot Nothing Then _port.ReadTimeout = value
        End Set
    End Property
    Public Property WriteTimeout As Integer Implements ISerialPort.WriteTimeout
        Get
            Return If(_port Is Nothing, 0, _port.WriteTimeout)
        End Get
        Set(value As Integer)
            If _port IsNot Nothing Then _port.WriteTimeout = value
        End Set
    End Property
    Public Property NewLine As String Implements ISerialPort.NewLine
        Get
            Return If(_port Is Nothing, "", _port.NewLine)
        End Get
        Set(value As String)
            If _port IsNot Nothing Then _port.NewLine = value
        End Set
    End Property
    Public Property DtrEnable As Boolean Implements ISerialPort.DtrEnable
        Get
            Return If(_port Is Nothing, False, _port.DtrEnable)
        End Get
        Set(value As Boolean)
            If _port IsNot Nothing Then _port.DtrEnable = value
        End Set
    End Property
    Public ReadOnly Property IsOpen As Boolean Implements ISerialPort.IsOpen
        Get
            Return If(_port Is Nothing, False, _port.IsOpen)
        End Get
    End Property
    Public Sub Open(port As String, baudRate As Integer) Implements ISerialPort.Open
        ' An earlier port is only closed here; _port is replaced below once the new port opens.
        If _port IsNot Nothing Then
            ActivityLog.LogWarn(Me, "Port already open, closing first.")
            _port.Close()
        End If

        ' The name must be one of My.Computer.Ports.SerialPortNames, matched exactly, or
        ' ArgumentException is thrown before any port is touched.
        If Not ValidatePortName(port) Then
            Throw New ArgumentException($"Invalid port name: {port}")
        End If

        Try
            _port = My.Computer.Ports.OpenSerialPort(port, baudRate)

        Catch ex As Exception
            ActivityLog.LogException(ex)
            Throw ex
        End Try

        ' Attached before the Open below, so data that arrives once the port is open is forwarded.
        AddHandler _port.DataReceived, AddressOf OnDataReceived

        ' OpenSerialPort normally returns an already open port, so this only opens it if it is
        ' still closed.
        If Not _port.IsOpen Then
            _port.Open()
        End If
    End Sub
    Private Function ValidatePortName(portName As String) As Boolean
        Return My.Computer.Ports.SerialPortNames.Contains(portName)
    End Function
    Public Sub Close() Implements ISerialPort.Close
        If _port IsNot Nothing Then
            RemoveHandler _port.DataReceived, AddressOf OnDataReceived
            _port.Close()
            _port.Dispose()
            _port = Nothing
        End If
    End Sub
    Public Sub Clear() Implements ISerialPort.Clear
        If _port IsNot Nothing Then
            _port.DiscardInBuffer()
            _port.DiscardOutBuffer()
        End If
    End Sub
    Public Function BytesToRead() As Integer Implements ISerialPort.BytesToRead
        Return If(_port Is Nothing, 0, _port.BytesToRead)
    End Function
    ''' <summary>
    ''' Returns "" instead of throwing when no port is open, by catching the NullReferenceException
    ''' from the Nothing _port; a read that outlasts ReadTimeout still throws from
    ''' SerialPort.ReadLine.
    ''' </summary>
    Public Function ReadLine() As String Implements ISerialPort.ReadLine
        Try
            Return _port.ReadLine()
        Catch ex As NullReferenceException
            Return ""
        End Try
    End Function
    Private Function ReadLineByChars() As String
        Dim complete As Boolean = False
        Dim buffer As String = ""

        While Not complete
            If _port.BytesToRead < 1 Then
                Thread.Sleep(100)
                Continue While
            End If

            Dim nextChar As Integer = _port.ReadChar()
            buffer += Convert.ToChar(nextChar)
            If nextChar = NewLine Then
                complete = True
            End If
        End While

        Return complete
    End Function
    Public Sub WriteLine(data As String) Implements ISerialPort.WriteLine
        If _port IsNot Nothing Then
            _port.WriteLine(data)
        End If
    End Sub
    ''' <summary>
    ''' Carries no data, so handlers must read it back through BytesToRead or ReadLine.
    ''' </summary>
    Public Event DataReceived As ISerialPort.DataReceivedEventHandler Implements ISerialPort.DataReceived
    ''' <summary>
    ''' SerialPort raises DataReceived on a secondary thread, so DataReceived handlers run off the
    ''' thread that called Open.
    ''' </summary>
    Protected Sub OnDataReceived(sender As Object, e As IO.Ports.SerialDataReceivedEventArgs)
        RaiseEvent DataReceived()
    End Sub
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        ' disposedValue makes the second and later Dispose calls do nothing, so the port is closed
        ' only once.
        If Not Me.disposedValue Then
            'port is being closed and disposed
            Me.Close()

            Me.disposedValue = True
        End If
    End Sub
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Public Function GetPortNames() As List(Of String) Implements ISerialPort.GetPortNames
        Return IO.Ports.SerialPort.GetPortNames().ToList()
    End Function
End Class
